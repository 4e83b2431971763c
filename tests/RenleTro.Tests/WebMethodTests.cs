/*
 * Each test deletes and reinserts its own rows with Sql, calls one web method with Post, and then
 * checks the JSON answer; two tests also check the stored sheet or the log file. Connection
 * settings come from Url.txt when the class loads, so a missing file fails every test at type
 * initialisation. All the tests share one database, so the assembly attribute runs them one at a
 * time.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Net.Http;
using Newtonsoft.Json.Linq;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// Each web method called as its callers call it: form fields POSTed through nginx and
// fastcgi-mono-server4 (tests/run.sh starts them), on rows put into the SQL Server stand-in here.
public class WebMethodTests
{
    const string UrlTxt = "/SierraDocs/WSDL_Pelleno/Url.txt";
    /// <summary>
    /// Lines are read by index: 0 is the server, 1 is part of the operations database name, 2 is
    /// the user id and 3 is the password.
    /// </summary>
    static readonly string[] Settings = File.ReadAllLines(UrlTxt);
    static readonly string Ope = "BDOpe_" + Settings[1] + "_" + DateTime.Now.Year + ".dbo.";

    static void Sql(string sql, params object[] values)
    {
        using (var connection = new SqlConnection("Server=" + Settings[0] + ";uid=" + Settings[2] + ";pwd=" + Settings[3] + ";database=BDPelleno"))
        using (var command = new SqlCommand(sql, connection))
        {
            for (int i = 0; i < values.Length; i++) command.Parameters.AddWithValue("@p" + i, values[i]);
            connection.Open();
            command.ExecuteNonQuery();
        }
    }

    static JObject Post(string method, params string[] fields)
    {
        var form = new Dictionary<string, string>();
        // Fields come as name and value pairs: an odd count throws at the last name, and a
        // repeated name keeps its later value.
        for (int i = 0; i < fields.Length; i += 2) form[fields[i]] = fields[i + 1];
        using (var http = new HttpClient())
        {
            // The body is parsed as JSON whatever the status code, so a non-JSON error page throws
            // in JObject.Parse.
            HttpResponseMessage response = http.PostAsync("http://127.0.0.1:8080/WSDL_Pelleno.asmx/" + method, new FormUrlEncodedContent(form)).Result;
            return JObject.Parse(response.Content.ReadAsStringAsync().Result);
        }
    }

    /// <summary>
    /// Recreates the client in the yearly OpeCli table and in PellenoCli; deleting first lets
    /// reruns reuse the key. PellenoCli is filled by column position.
    /// </summary>
    static void Client(string key, string name, string office)
    {
        Sql("DELETE FROM " + Ope + "OpeCli WHERE OpeCli_Cve = @p0; DELETE FROM PellenoCli WHERE PellenoCli_Cve = @p0", key);
        Sql("INSERT INTO " + Ope + "OpeCli (OpeCli_Cve, OpeCli_Rfc, OpeCli_Nom, OpeCli_NomCom, OpeCli_Mun, OpeCli_Ema, OpeCli_Tel, OpeCli_Zon, OpeCli_Gpo) " +
            "VALUES (@p0, @p1, @p2, @p2, 'Puebla', 'c@x.mx', '555', '001', '001')", key, "RFC" + key, name);
        Sql("INSERT INTO PellenoCli VALUES (@p0, @p1, 1, 0, 1)", key, office);
    }

    [Fact]
    public void RequestDataTablesAnswersTheThreeCatalogues()
    {
        // Each row is deleted before it is inserted, so reruns hit no duplicate keys.
        Sql("DELETE FROM PellenoSis WHERE PellenoSis_Cve = '071'; INSERT INTO PellenoSis VALUES ('071', @p0)", "Nomina");
        Sql("DELETE FROM PellenoSer WHERE PellenoSer_Cve = '072'; INSERT INTO PellenoSer VALUES ('072', @p0)", "Soporte");
        Sql("DELETE FROM PellenoAse WHERE PellenoAse_Cve = '0073'; INSERT INTO PellenoAse VALUES ('0073', @p0, 'Ana', '001', 'ana@x.mx', 'A')", "Ana Ruiz");

        JObject answer = Post("RequestDataTables", "data", "x");

        Assert.Equal("200", (string)answer["status"]);
        Assert.Contains(answer["sistemas"], row => (string)row["Cve"] == "071" && (string)row["Des"] == "Nomina");
        Assert.Contains(answer["servicios"], row => (string)row["Cve"] == "072" && (string)row["Des"] == "Soporte");
        Assert.Contains(answer["asesores"], row => (string)row["Clave"] == "0073" && (string)row["NombreLargo"] == "Ana Ruiz");
    }

    [Fact]
    public void RequestClientFindsTheClientAndTheOffices()
    {
        Client("00081", "Ferreteria Tlaxcala", "001");
        Sql("DELETE FROM PellenoZon WHERE PellenoZon_Cve = '001'; INSERT INTO PellenoZon VALUES ('001', @p0)", "Puebla");

        JObject answer = Post("RequestClient", "query", "Tlaxcala", "oficina", "1");

        Assert.Equal("200", (string)answer["status"]);
        // Expects this client to be the only match for the query, so other rows that match
        // Tlaxcala would fail the test.
        Assert.Equal(1, (int)answer["count"]);
        Assert.Equal("00081", (string)answer["clientes"][0]["id"]);
        Assert.Equal("1", (string)answer["clientes"][0]["polizaSistemas"]);
        Assert.Contains(answer["oficinas"], row => (string)row["id"] == "001" && (string)row["oficina"] == "Puebla");
    }

    [Fact]
    public void InsertHojaServicioStoresTheSheetWithTheClientsData()
    {
        Client("00082", "Papeleria Cholula", "001");
        Sql("DELETE FROM PellenoSis WHERE PellenoSis_Cve = '081'; INSERT INTO PellenoSis VALUES ('081', @p0)", "Contabilidad");
        Sql("DELETE FROM PellenoAse WHERE PellenoAse_Cve = '0082'; INSERT INTO PellenoAse VALUES ('0082', 'Luis', 'Luis', '001', 'l@x.mx', 'A')");
        // Ticks modulo 10,000,000 give at most seven digits, a folio unlikely to repeat between
        // runs.
        string ticket = (DateTime.Now.Ticks % 10000000).ToString();

        // Client 82, adviser 82 and system 81 are sent unpadded, while the rows above use 00082,
        // 0082 and 081; the names asserted below match only if the method resolves these numbers
        // to those keys.
        JObject answer = Post("InsertHojaServicio", "tipoHojaServicio", "5", "folioTicket", ticket, "fecha", "2026-03-01",
            "cliente", "82", "asesor", "82", "servicio", "1", "horas", "2", "trabajo", "instalacion", "importe", "350.50",
            "nombreSolicitante", "rosa", "sistema", "81");

        Assert.Equal("200", (string)answer["status"]);
        // The sheet type followed by the ticket padded to eight digits: ticket 42817 gives
        // 500042817.
        Assert.Equal("5" + ticket.PadLeft(8, '0'), (string)answer["folioHojaServicio"]);
        using (var connection = new SqlConnection("Server=" + Settings[0] + ";uid=" + Settings[2] + ";pwd=" + Settings[3] + ";database=BDPelleno"))
        using (var command = new SqlCommand("SELECT PellenoHse_Nom, PellenoHse_NomSis, PellenoHse_Tra, PellenoHse_Imp FROM PellenoHse WHERE PellenoHse_Cve = @p0", connection))
        {
            command.Parameters.AddWithValue("@p0", "5" + ticket.PadLeft(8, '0'));
            connection.Open();
            using (SqlDataReader row = command.ExecuteReader())
            {
                Assert.True(row.Read());
                // The work text is sent in lower case and expected back in upper case; the amount
                // must read back as the double 350.5.
                Assert.Equal(new object[] { "Papeleria Cholula", "Contabilidad", "INSTALACION", 350.5 },
                    Enumerable.Range(0, 4).Select(i => row.GetValue(i)).ToArray());
            }
        }
    }

    [Fact]
    public void ValidateFolioClienteKnowsTheClientsSaleAndLogsTheRequest()
    {
        Sql("DELETE FROM PellenoVta WHERE PellenoVta_Fol = 91; INSERT INTO PellenoVta VALUES (91, 83)");

        JObject answer = Post("ValidateFolioCliente", "folio", "91", "cliente", "83");

        Assert.True((bool)answer["estatus"]);
        Assert.Equal("Información válida", (string)answer["mensaje"]);
        // The method must also append a line with folio / client to the log at this fixed path.
        Assert.Contains("ValidateFolioCliente -- 91 / 83", File.ReadAllText("/SierraDocs/WSDL_Pelleno/Logs/WSDL_Pelleno.log"));
    }
}
