using DralaRia.Common.Enums;
using DralaRia.Model.EF;
using IntegraitonR3.Commands;
using IntegraitonR3.Models;
using Newtonsoft.Json.Linq;
using PassportApi;
using R3Example;
using System;
using System.Collections.Generic;
using System.Linq;
using Xunit;

namespace IntegraitonR3.Tests
{
    public class R3IntegrationTests
    {
        [Fact]
        public void SendsPassportAndWritesSuccessStatus()
        {
            using (var server = new PassportApiServer("r3user", "r3secret"))
            {
                // With matching credentials the post is accepted and the status holds two lines
                // ending in OK.
                Assert.Equal("Отправка прошла успешно.\nOK", Program.Status(Program.Send(server.Url, "r3user", "r3secret")));
                // Exactly one body arrives; its qualities are the two table rows, then the
                // counting point and the sampling place.
                var qualities = JObject.Parse(Assert.Single(server.Received))["Qualities"];
                Assert.Equal(new[] { "Плотность", "Сера", "Точка учета", "Место отбора" }, qualities.Select(q => (string)q["NameQuality"]));
                Assert.Equal("Tank 5", (string)qualities.Last()["SampleValue"]);
            }
        }

        [Fact]
        public void RefusedPostWritesFailedStatus()
        {
            using (var server = new PassportApiServer("r3user", "r3secret"))
            {
                // A wrong password fails the Basic check, so the server answers 401 and keeps
                // nothing.
                Assert.Equal("Отправка данных не удалась.\nUnauthorized.", Program.Status(Program.Send(server.Url, "r3user", "wrong")));
                Assert.Empty(server.Received);
            }
        }

        [Fact]
        public void FillRThreeTakesActiveCurrentElseNewestHistoricAndSkipsTheRest()
        {
            var db = Program.Database("", "", "");
            db.RndvPr.Add(new RndvPr { PR = "Density", VERSION = 3, SS = 1000004, UNIT = "mg/kg" });
            db.RndvPr.Add(new RndvPr { PR = "Sulfur", VERSION = 2, SS = 1000004, UNIT = "kg/m3" });
            db.RndvPr.Add(new RndvPr { PR = "Sulfur", VERSION = 3, SS = 1000011, ACTIVE = NullableBool.False, UNIT = "mg/kg" });
            db.RndvPr.Add(new RndvPr { PR = "Water", VERSION = 1, SS = 1000011, ACTIVE = NullableBool.False, UNIT = "mg/kg" });
            db.RndvPr.Add(new RndvPr { PR = "Color", VERSION = 1, SS = 1000004, UNIT = "mg/kg" });
            db.RndvPrAu.Add(new RndvPrAu { PR = "Water", AU = 1, VERSION = 1 });
            db.RndvPrAu.Add(new RndvPrAu { PR = "Color", AU = 2, VERSION = 1 });
            var rows = new[] { "Density", "Sulfur", "Water", "Color" }
                .Select((pa, i) => new PasportMainTable { number = i + 1, PA = pa, DESCRIPTION_RUS = pa, VALUE_RUS = i == 1 ? "-" : "5", NORM_STO_RUS = i == 1 ? "" : "4-6" }).ToList();

            var r3 = R3Commads.FillRThree(new DralaRia.Model.Sample(), new PassportLayoutTable { passportNumber = "-" }, rows, db);

            // Density keeps the unit of its version 2 even though version 3 exists, and Sulfur
            // takes version 2's kg/m3 over versions 1 and 3; Sulfur's '-' and '' become 0, and
            // Water and Color, each linked to only one attribute, are dropped.
            Assert.Equal(new[] { "1 Density кг/м3 31 5 4-6", "2 Sulfur кг/м3 31 0 0" },
                r3.Qualities.Select(q => $"{q.NumberParameter} {q.NameQuality} {q.NameUnit} {q.UnitKSSSId} {q.SampleValue} {q.NormativeValue}"));
            // With no Ksss field in the sample and '-' as the passport number, both come out as 0.
            Assert.Equal(new[] { "0", "0" }, new[] { r3.KSSS, r3.PassportNumber });
        }

        [Fact]
        public void FillRThreeKeepsAParameterWhoseUnitIsNotInTheUnitTable()
        {
            var db = Program.Database("", "", "");
            db.RndvPr.Add(new RndvPr { PR = "Water", VERSION = 1, SS = 1000004, UNIT = "%" });
            db.RndvPrAu.Add(new RndvPrAu { PR = "Water", AU = 1, VERSION = 1 });
            var rows = new List<PasportMainTable> { new PasportMainTable { number = 1, PA = "Water", DESCRIPTION_RUS = "Вода", VALUE_RUS = "0.1" } };

            var quality = Assert.Single(R3Commads.FillRThree(new DralaRia.Model.Sample(), new PassportLayoutTable(), rows, db).Qualities);
            // The double space is the empty unit name: '%' is not in the unit table, so the id is
            // 0 but the row stays.
            Assert.Equal("Вода  0 0.1", $"{quality.NameQuality} {quality.NameUnit} {quality.UnitKSSSId} {quality.SampleValue}");
        }

        [Fact]
        public void MissingCredentialsThrow()
        {
            var db = Program.Database("", "", "");
            // The table still exists but is empty, so SqlQuery returns no rows instead of throwing
            // the invalid object error.
            db.Database.Tables["DralariaSuite.RndaAuthorization"].Clear();
            Assert.Equal("Missing auth data for web api", Assert.Throws<Exception>(() => R3Commads.GetAuthorizationData(db)).Message);
        }
    }
}
