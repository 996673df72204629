/*
 * Passport header as the host supplies it: product name, issue date and number as text, and a
 * user's full name.
 */
namespace IntegraitonR3.Models
{
    /// <summary>
    /// Шапка паспорта
    /// </summary>
    public class PassportLayoutTable
    {
        public string productName { get; set; }
        public string passportIssueDate { get; set; }
        public string passportNumber { get; set; }
        public string userFullName { get; set; }
    }
}
