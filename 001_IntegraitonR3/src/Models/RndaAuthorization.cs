namespace IntegraitonR3.Models
{
    /// <summary>
    /// Данные авторизации web api ЭПП
    /// </summary>
    public class RndaAuthorization
    {
        public string Login { get; set; }
        public string Password { get; set; }
        public string Url { get; set; }
    }
}
