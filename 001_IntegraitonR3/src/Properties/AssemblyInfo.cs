using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("IntegraitonR3.Tests")]
[assembly: InternalsVisibleTo("R3Example")]
