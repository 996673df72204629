namespace IntegraitonR3.Properties
{
    /// <summary>
    /// Ресурсы сборки
    /// </summary>
    internal static class Resources
    {
        private static global::System.Resources.ResourceManager resourceMan;

        internal static global::System.Resources.ResourceManager ResourceManager =>
            resourceMan ?? (resourceMan = new global::System.Resources.ResourceManager("IntegraitonR3.Properties.Resources", typeof(Resources).Assembly));

        /// <summary>
        /// AES ключ данных авторизации
        /// </summary>
        internal static string Key => ResourceManager.GetString("Key");
    }
}
