/*
 * Builds a quality report for a sample's passport, sends it as JSON by HTTP POST with Basic
 * authorization, and records the outcome on the sample. FillRThree reads the sample's
 * "ICQDataSheet" card and parameter tables from the database context to build an R3 model with one
 * quality row per matched passport row. AddCountingPoint and AddSamplingPlace append fixed rows to
 * that same model. GetAuthorizationData reads and AES-decrypts the stored credentials that
 * SendPostRequestKssh needs, and the "Success"/"Failed" pair it returns carries a message that
 * WriteSendStatus can store; JsonSerialization writes the model to a file.
 */
using IntegraitonR3.Cryptography;
using IntegraitonR3.Models;
using IntegraitonR3.Properties;
using Newtonsoft.Json;
using NLog;
using DralaRia.Model;
using DralaRia.Model.BaseTypes;
using DralaRia.Model.EF;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;

namespace IntegraitonR3.Commands
{
    /// <summary>
    /// Команды ЭПП
    /// </summary>
    internal static class R3Commads
    {
        #region private метод

        /// <summary>
        /// Заполнить ЭПП Р3 
        /// </summary>
        /// <param name="sample">Швет пробы</param>
        /// <param name="pasportLayoutTable">Данные папорта для отпрвки</param>
        /// <returns></returns>
        internal static Models.R3 FillRThree(ISample sample, PassportLayoutTable pasportLayoutTable, List<PasportMainTable> passportMainTables, DralaRiaConnection databaseContext)
        {
            //Получить таблицы для расчетов
            var rndvAu = databaseContext.RndvAu.ToList();
            // Both attribute tables are loaded once into memory, so the attribute lookups at 42-43
            // and inside the loop filter lists instead of querying again.
            var rndvPrAu = databaseContext.RndvPrAu.ToList();
            // When the sample has no card with this short description, icqCard is null, the chain
            // at 45 yields a null ksss, and the formatter turns it into "0".
            var icqCard = sample.InfoCards.FirstOrDefault(c => c.ShortDescription == "ICQDataSheet");
            // Two status records are fetched by key: the first is matched against active
            // parameters, the second against historic versions as a fallback in the loop below.
            var ssCurrent = databaseContext.RndvSs.Find(1000011);
            var ssHistoric = databaseContext.RndvSs.Find(1000004);
            // Only the highest VERSION of each named attribute is kept; its AU decides which
            // parameter links count below.
            var R3Attribute = rndvAu.Where(c => c.SHORT_DESC == "R3").OrderByDescending(c => c.VERSION).FirstOrDefault();
            var KSSSAttribute = rndvAu.Where(c => c.SHORT_DESC == "KSSS_pr").OrderByDescending(c => c.VERSION).FirstOrDefault();

            var ksss = icqCard?.InfoFields?.FirstOrDefault(c => c.Identifier == "Ksss")?.InfoFieldValue;
            // Numeric identifiers start at zero, and every text field passes through
            // NullOrEmptyFormatter, so a missing or "-" value is sent as "0" rather than null.
            var rThree = new Models.R3 
            { 
                Idpcmag = 0,
                IdPNPMag = 0,
                KSSS = ksss.NullOrEmptyFormatter(),
                ProductCode = 0,
                ProductName = pasportLayoutTable.productName.NullOrEmptyFormatter(),
                PassportIssueDate = pasportLayoutTable.passportIssueDate.NullOrEmptyFormatter(),
                PassportNumber = pasportLayoutTable.passportNumber.NullOrEmptyFormatter(),
                DocumentType = "P",
                DocumentMode = 3,
                SampleCode = 0,
                Status = "U",
                FullName = pasportLayoutTable.userFullName.NullOrEmptyFormatter()
            };

            // Each passport row adds at most one quality entry; a row is skipped when no parameter
            // matches or the parameter has no link to the R3 attribute.
            foreach (var passportMainTable in passportMainTables)
            {
                // PR is matched against the row's PA, which can return several versions of the
                // same parameter.
                var allPr = databaseContext.RndvPr.ToList().Where(c => c.PR == passportMainTable.PA).ToList();
                // Preference order: the first active parameter in the current status; otherwise
                // the highest VERSION in the historic status. Example: only versions 1 and 2
                // exist, both historic and inactive, so version 2 is chosen.
                var selectedParameter = allPr.FirstOrDefault(c => c.ACTIVE == DralaRia.Common.Enums.NullableBool.True && c.SS == ssCurrent.SS);
                if (selectedParameter == null)
                    selectedParameter = allPr.OrderByDescending(c => c.VERSION).FirstOrDefault(c => c.SS == ssHistoric.SS);
                if (selectedParameter == null)
                    continue;
                // The latest link between the chosen parameter and the R3 attribute decides
                // inclusion; its value is not used further.
                var R3 = rndvPrAu.Where(c => c.PR == selectedParameter.PR && c.AU == R3Attribute.AU).OrderByDescending(c => c.VERSION).FirstOrDefault();
                if (R3 == null || selectedParameter == null)
                    continue;

                // The latest KSSS_pr link supplies Iduquality; when there is none, the
                // null-conditional gives null and the formatter sends "0".
                var representAu = rndvPrAu.Where(c => c.PR == selectedParameter.PR && c.AU == KSSSAttribute.AU).OrderByDescending(c => c.VERSION).FirstOrDefault();
                // The unit is found by comparing UNIT_MAIN with the parameter's UNIT.
                var unit = databaseContext.RndvUnit.ToList().FirstOrDefault(c => c.UNIT_MAIN == selectedParameter.UNIT);
                // The unit name comes from the language row found by the composite key of unit id
                // and 2.
                var unitLang = unit == null ? null : databaseContext.RndvUnitLang.Find(unit.UNIT_ID, 2);
                // With no unit the id is 0; with a unit but no matching row, FirstOrDefault on int
                // also gives 0.
                var unitKsssId = unit == null ? 0 : databaseContext.Database.SqlQuery<int>("SELECT Id FROM [DralariaSuite].[RndaUnitKSSS] WHERE [RndtUnitId] = @UnitId", new SqlParameter("@UnitId", unit.UNIT_ID)).FirstOrDefault();

                // CorrespondsNorm is always 2 for passport rows, while the fixed rows from
                // AddCountingPoint and AddSamplingPlace use 0.
                rThree.Qualities.Add(new R3Qualitiy()
                {
                    NumberParameter = passportMainTable.number,
                    Iduquality = representAu?.VALUE.NullOrEmptyFormatter(),
                    NameQuality = passportMainTable.DESCRIPTION_RUS.NullOrEmptyFormatter(),
                    NameUnit = unitLang?.UNIT.NullOrEmptyFormatter(),
                    SampleValue = passportMainTable.VALUE_RUS.NullOrEmptyFormatter(),
                    UnitKSSSId = unitKsssId,
                    NormativeValue = passportMainTable.NORM_STO_RUS.NullOrEmptyFormatter(),
                    CorrespondsNorm = 2
                });
            }



            // The model is returned unsent; sending and saving are done by the other methods.
            return rThree;
        }

        /// <summary>
        /// Отправка данных в ЭПП 
        /// </summary>
        /// <param name="rThree">Модель для отправки</param>
        /// <param name="authInfo">Данные авторизации</param>
        /// <param name="sampleId"></param>
        /// <returns>Отчет об отправке - KVP. Success - Отпарвлен. Failed - Не отправлен</returns>
        internal static KeyValuePair<string, string> SendPostRequestKssh(Logger logger, Models.R3 rThree, RndaAuthorization authInfo, decimal? sampleId)
        {
            // Default settings keep null properties in the request body, unlike the file from
            // JsonSerialization, which drops them.
            string strContent = JsonConvert.SerializeObject(rThree);
            var content = new StringContent(strContent, Encoding.UTF8, "application/json");
            var sendResult = new KeyValuePair<string, string>();

            // A new HttpClient is created for each call and disposed when the using block ends.
            using (var client = new HttpClient())
            {
                // The header is built from whatever credentials are passed in, normally the
                // decrypted ones from GetAuthorizationData.
                client.DefaultRequestHeaders.Authorization = BasicAuthorization(authInfo.Login, authInfo.Password);

                try
                {
                    // Result blocks until the response arrives; network or timeout failures
                    // surface as an exception handled by the catch below.
                    var response = client.PostAsync(authInfo.Url, content).Result;
                    // Any status outside the 2xx range counts as failure, and the status code name
                    // is put into the message.
                    if (!response.IsSuccessStatusCode)
                    {
                        sendResult = new KeyValuePair<string, string>("Failed",
                            string.Format("Отправка данных не удалась.\n{0}.", response.StatusCode));
                        // The logged exception is a new empty one carrying only Source; it is not
                        // thrown.
                        logger.Error(new Exception { Source = "IntegrationR3" }, string.Format("Failed to send request KSSH, error code: {0}, sample id: {1}", response.StatusCode, sampleId));

                    }
                    else
                    {
                        // The "Success" key tells callers the post was accepted; the message keeps
                        // the status code.
                        sendResult = new KeyValuePair<string, string>("Success",
                            string.Format("Отправка прошла успешно.\n{0}", response.StatusCode));
                        logger.Info(string.Format("Succesfully to send request KSSH, response code: {0}, sample id: {1}", response.StatusCode, sampleId));
                    }
                }
                catch (Exception ex)
                {
                    // Exceptions from the request become a "Failed" pair with their message, so
                    // the request itself does not throw out of this method.
                    sendResult = new KeyValuePair<string, string>("Failed",
                        "Отправка данных не удалась.\nОшибка в программе: " + ex.Message + ".");
                    logger.Error(ex, string.Format("Failed to to send request KSSH, sample id: {0}", sampleId));
                }
            }

            // Each branch above assigns sendResult, so the returned pair always has a "Success" or
            // "Failed" key.
            return sendResult;
        }

        /// <summary>
        /// Получить данные авторизации
        /// </summary>
        /// <param name="databaseContext"></param>
        /// <returns>Данные авторизации</returns>
        /// <exception cref="Exception">Не подали данные авторизаии</exception>
        internal static RndaAuthorization GetAuthorizationData(DralaRiaConnection databaseContext)
        {
            // Only the first row of the table is used; SELECT * maps columns onto
            // RndaAuthorization by name.
            var authInfo = databaseContext.Database
                .SqlQuery<RndaAuthorization>("SELECT * FROM [DralariaSuite].[RndaAuthorization]")
                .FirstOrDefault();

            // Without a stored row nothing can be sent, so the method throws instead of returning
            // empty credentials.
            if (authInfo == null)
                throw new Exception("Missing auth data for web api");

            // The key is the UTF-8 bytes of a resource string, so its byte length must be a valid
            // AES key size (16, 24 or 32) or decryption fails; the IV is 16 bytes, the AES block
            // size.
            var key = Encoding.UTF8.GetBytes(Properties.Resources.Key);
            var iv = new byte[16];
            // Login and password are stored as Base64 ciphertext, decoded and decrypted with the
            // same key and IV; Url is copied unchanged.
            var login = Convert.FromBase64String(authInfo.Login).DecryptStringFromBytesAes(key, iv);
            var password = Convert.FromBase64String(authInfo.Password).DecryptStringFromBytesAes(key, iv);

            return new RndaAuthorization 
            { 
                Login = login,
                Password = password,
                Url = authInfo.Url
            };
        }

        /// <summary>
        /// Записать статус отпавки
        /// </summary>
        /// <param name="sample">Обрабатываемая проба</param>
        /// <param name="message">Строка статуса</param>
        internal static void WriteSendStatus(ISample sample, string message)
        {
            // The card lookup is the same one FillRThree uses for the KSSS value.
            var icqCard = sample.InfoCards.FirstOrDefault(c => c.ShortDescription == "ICQDataSheet");
            var R3SendStatus = icqCard?.InfoFields?.FirstOrDefault(c => c.Identifier == "R3SendStatus");

            // When the card or the field is missing, the status is dropped without error.
            if (R3SendStatus != null)
                R3SendStatus.InfoFieldValue = message;
        }

        /// <summary>
        /// Серилизация данных
        /// </summary>
        /// <param name="rThree">Модель для сереализации</param>
        internal static void JsonSerialization(Models.R3 rThree)
        {
            // The folder under the user's Personal folder is created on first use.
            string folder = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "/JsonR3Files";
            if (!System.IO.Directory.Exists(folder))
                System.IO.Directory.CreateDirectory(folder);

            // The file name depends only on the passport number, so a later model with the same
            // number overwrites the earlier file.
            string path = folder + $"/R3_{rThree.PassportNumber}.json";
            JsonSerializer serializer = new JsonSerializer();
            // Null properties are left out of the file, unlike the POST body.
            serializer.NullValueHandling = NullValueHandling.Ignore;
            using (var sw = new System.IO.StreamWriter(path))
            {
                using (var jsonWriter = new JsonTextWriter(sw))
                {
                    jsonWriter.Formatting = Formatting.Indented;
                    serializer.Serialize(jsonWriter, rThree);
                }
            }
        }

        /// <summary>
        /// Добавить точку учета
        /// </summary>
        /// <param name="rThree">Добаляемое качество</param>
        internal static void AddCountingPoint(ref Models.R3 rThree)
        {
            // Appends a fixed quality row whose values never depend on the sample; it goes after
            // the rows FillRThree produced.
            rThree.Qualities.Add(new R3Qualitiy()
            {
                Iduquality = "3435",
                NameQuality = "Точка учета",
                UnitKSSSId = 59,
                SampleValue = "1318",
                CorrespondsNorm = 0,
                NameUnit = "0",
                NormativeValue = "0",
                NumberParameter = 0
            });
        }

        /// <summary>
        /// Добавить Место отбора
        /// </summary>
        /// <param name="rThree">Добаляемое качество</param>
        /// <param name="batchNumber">Номер партии</param>
        internal static void AddSamplingPlace(ref Models.R3 rThree, string batchNumber)
        {
            // batchNumber is stored as SampleValue without the "0" formatting, so a null batch
            // number stays null in the sent JSON.
            rThree.Qualities.Add(new R3Qualitiy()
            {
                Iduquality = "ZQ_T",
                NameQuality = "Место отбора",
                UnitKSSSId = 59,
                SampleValue = batchNumber,
                CorrespondsNorm = 0,
                NameUnit = "0",
                NormativeValue = "0",
                NumberParameter = 0
            });
        }

        /// <summary>
        /// Получить заголовок для авторизации
        /// </summary>
        /// <param name="login"></param>
        /// <param name="password"></param>
        /// <returns></returns>
        private static AuthenticationHeaderValue BasicAuthorization(string login, string password)
        {
            // Basic scheme: "login:password" is turned into ASCII bytes and Base64-encoded; ASCII
            // encoding replaces non-ASCII characters with '?'.
            var authenticationString = $"{login}:{password}";
            var base64Bytes = Convert.ToBase64String(Encoding.ASCII.GetBytes(authenticationString));
            return new AuthenticationHeaderValue("Basic", base64Bytes);
        }

        /// <summary>
        /// Форматер null в "0";
        /// </summary>
        /// <param name="line">Строка для форматирования</param>
        /// <returns>Отформатированая строка</returns>
        private static string NullOrEmptyFormatter(this string line)
        {
            // Example: null, "" and "-" all give "0", "5.2" stays "5.2", and a single space is
            // kept because it is not empty.
            return string.IsNullOrEmpty(line) || line == "-" ? "0" : line;
        }
        #endregion
    }
}
