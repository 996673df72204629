Imports PostSharp.Patterns.Diagnostics
Namespace Common

    ''' <summary>
    ''' This class is used just to "poke" the <see cref="LogManager"/> class in order to initiate logging as soon as 
    ''' possible. This is needed, for example, when we want that <see cref="AbstractExceptionHandler"/> to hook 
    ''' a domain wide exception handler for all top level exception willing to catch exception out of the main
    ''' thread.
    ''' </summary>
    Friend Class LoggingInitializer

        ''' <summary>
        ''' The private constructor prevents instances; only the shared members are meant to be
        ''' used.
        ''' </summary>
        Private Sub New()

        End Sub

        Shared Sub New()

        End Sub

        ''' <summary>
        ''' The empty body is intentional. Calling Poke runs the woven Log aspect, which touches
        ''' LogManager early.
        ''' </summary>
        <Log>
        Friend Shared Sub Poke()

        End Sub

    End Class
End Namespace
