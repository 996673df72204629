/*
 * Sends one sample's passport: reads the web API credentials, fills the document from the sample,
 * header, rows and database, appends a counting point and the batch's sampling place, serializes
 * and posts it, and writes the result into the sample.
 */
using DralaRia.Model;
using DralaRia.Model.EF;
using IntegraitonR3.Commands;
using IntegraitonR3.Models;
using NLog;
using System.Collections.Generic;

namespace IntegraitonR3
{
    /// <summary>
    /// Отправка ЭПП пробы
    /// </summary>
    public static class R3Integration
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Заполнить, сохранить и отправить ЭПП, записать статус отправки в пробу
        /// </summary>
        public static void Send(ISample sample, PassportLayoutTable pasportLayoutTable, List<PasportMainTable> passportMainTables, DralaRiaConnection databaseContext, string batchNumber)
        {
            // Credentials come first, so a missing row throws before anything is built or sent.
            var authInfo = R3Commads.GetAuthorizationData(databaseContext);
            var rThree = R3Commads.FillRThree(sample, pasportLayoutTable, passportMainTables, databaseContext);
            R3Commads.AddCountingPoint(ref rThree);
            R3Commads.AddSamplingPlace(ref rThree, batchNumber);
            R3Commads.JsonSerialization(rThree);
            var sendResult = R3Commads.SendPostRequestKssh(logger, rThree, authInfo, sample.Id);
            R3Commads.WriteSendStatus(sample, sendResult.Value);
        }
    }
}
