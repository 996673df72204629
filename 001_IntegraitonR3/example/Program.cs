// Example: the LIMS host's part. Fills the stand-in database, builds a sample with its passport and sends it to the passport web API stand-in.
using DralaRia.Common.Enums;
using DralaRia.Model;
using DralaRia.Model.BaseTypes;
using DralaRia.Model.EF;
using IntegraitonR3;
using IntegraitonR3.Models;
using IntegraitonR3.Properties;
using PassportApi;
using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;

namespace R3Example
{
    /// <summary>
    /// Builds the example database, sample and passport and reads back the status; tests call Send,
    /// Database and Status directly, and Main runs them against a local PassportApiServer.
    /// </summary>
    public static class Program
    {
        public static void Main()
        {
            // The server expects the same login and password that the database row holds, so its
            // Basic check passes.
            using (var server = new PassportApiServer("r3user", "r3secret"))
            {
                var sample = Send(server.Url, "r3user", "r3secret");
                Console.WriteLine("R3SendStatus: " + Status(sample));
                server.Received.ForEach(Console.WriteLine);
            }
        }

        /// <summary>
        /// Reads the first info card's R3SendStatus field; this throws if there are no cards or no
        /// such field, because List.Find then returns null.
        /// </summary>
        public static string Status(Sample sample) => sample.InfoCards[0].InfoFields.Find(f => f.Identifier == "R3SendStatus").InfoFieldValue;

        public static Sample Send(string url, string login, string password)
        {
            var sample = new Sample { Id = 1 };
            sample.InfoCards.Add(new InfoCard { ShortDescription = "ICQDataSheet", InfoFields = { new InfoField { Identifier = "Ksss", InfoFieldValue = "100245" }, new InfoField { Identifier = "R3SendStatus" } } });
            var layout = new PassportLayoutTable { productName = "Diesel fuel", passportIssueDate = "2024-05-01", passportNumber = "P-17", userFullName = "I. Petrov" };
            // Sulfur's '-' value and empty norm are the case the FillRThree test expects to come
            // out as 0 and 0.
            var rows = new List<PasportMainTable>
            {
                new PasportMainTable { number = 1, PA = "Density", DESCRIPTION_RUS = "Плотность", VALUE_RUS = "835", NORM_STO_RUS = "820-845" },
                new PasportMainTable { number = 2, PA = "Sulfur", DESCRIPTION_RUS = "Сера", VALUE_RUS = "-", NORM_STO_RUS = "" }
            };
            // The tests expect 'Tank 5' as the value of the last posted quality.
            R3Integration.Send(sample, layout, rows, Database(url, login, password), "Tank 5");
            return sample;
        }

        public static DralaRiaConnection Database(string url, string login, string password)
        {
            var db = new DralaRiaConnection();
            db.RndvAu.Add(new RndvAu { AU = 1, SHORT_DESC = "R3", VERSION = 1 });
            db.RndvAu.Add(new RndvAu { AU = 2, SHORT_DESC = "KSSS_pr", VERSION = 1 });
            db.RndvSs.Add(new RndvSs { SS = 1000011 });
            db.RndvSs.Add(new RndvSs { SS = 1000004 });
            db.RndvUnit.Add(new RndvUnit { UNIT_ID = 1, UNIT_MAIN = "kg/m3" });
            db.RndvUnit.Add(new RndvUnit { UNIT_ID = 2, UNIT_MAIN = "mg/kg" });
            db.RndvUnitLang.Add(new RndvUnitLang { UNIT_ID = 1, LANG_ID = 2, UNIT = "кг/м3" });
            db.RndvUnitLang.Add(new RndvUnitLang { UNIT_ID = 2, LANG_ID = 2, UNIT = "мг/кг" });
            db.RndvPr.Add(new RndvPr { PR = "Density", VERSION = 2, SS = 1000011, ACTIVE = NullableBool.True, UNIT = "kg/m3" });
            db.RndvPr.Add(new RndvPr { PR = "Sulfur", VERSION = 1, SS = 1000004, ACTIVE = NullableBool.False, UNIT = "mg/kg" });
            // Each parameter gets attribute 1 (R3) with value 1 and attribute 2 (KSSS_pr) with its
            // own value.
            foreach (var pr in new[] { "Density", "Sulfur" })
            {
                db.RndvPrAu.Add(new RndvPrAu { PR = pr, AU = 1, VERSION = 1, VALUE = "1" });
                db.RndvPrAu.Add(new RndvPrAu { PR = pr, AU = 2, VERSION = 1, VALUE = pr == "Density" ? "3412" : "3478" });
            }
            // Raw tables are keyed 'schema.table', the form SqlQuery looks them up by; KSSS unit
            // ids 31 and 44 map to units 1 and 2, and the tests expect Density to get 31.
            db.Database.Tables["DralariaSuite.RndaUnitKSSS"] = new List<object> { new { Id = 31, RndtUnitId = 1 }, new { Id = 44, RndtUnitId = 2 } };
            // Login and password are stored encrypted next to the server URL, in the one
            // authorization row.
            db.Database.Tables["DralariaSuite.RndaAuthorization"] = new List<object> { new { Id = 1, Login = Encrypt(login), Password = Encrypt(password), Url = url } };
            return db;
        }

        /// <summary>
        /// AES in its default CBC mode with PKCS7 padding, with the UTF-8 bytes of Resources.Key as
        /// the key and a zero IV, Base64-encoded; CreateEncryptor throws unless the key is 16, 24
        /// or 32 bytes.
        /// </summary>
        private static string Encrypt(string text)
        {
            using (var aes = Aes.Create())
            using (var encryptor = aes.CreateEncryptor(Encoding.UTF8.GetBytes(Resources.Key), new byte[16]))
            {
                var bytes = Encoding.UTF8.GetBytes(text);
                return Convert.ToBase64String(encryptor.TransformFinalBlock(bytes, 0, bytes.Length));
            }
        }
    }
}
