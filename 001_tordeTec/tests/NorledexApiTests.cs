/*
 * Tests call the service through a real WCF channel over BasicHttpBinding, so every entity makes a
 * serialization round trip, against the database of the Norledex connection string. One Host
 * fixture serves the whole class, and xUnit creates a new class instance for each test, so each
 * test gets its own eight-character unique prefix for document types and client codes. Nothing is
 * deleted, so the assertions rely on that prefix, or on relative order, to stay true across runs.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.ServiceModel;
using System.Transactions;
using tordeTec;
using velvovoSBSEntities;
using Xunit;

public class NorledexApiTests : IClassFixture<NorledexApiTests.Host>
{
    /// <summary>
    /// The service as NorledexApi.exe hosts it, and a WCF client of it.
    /// </summary>
    public class Host : IDisposable
    {
        /// <summary>
        /// The field initializer runs before the constructor, so the tables exist before the host
        /// opens.
        /// </summary>
        private readonly ServiceHost service = NorledexApi.CreateHost();
        public readonly INorledexApi Api;

        public Host()
        {
            service.Open();
            // Mono's ServiceHost.Open leaves an ambient transaction on this thread, which SqlClient would enlist in.
            Transaction.Current = null;
            // The binding and the base address are used as given, so the service endpoint in
            // App.config has to use a matching binding.
            Api = new ChannelFactory<INorledexApi>(new BasicHttpBinding(), new EndpointAddress(service.BaseAddresses[0])).CreateChannel();
        }

        public void Dispose() => service.Close();
    }

    private readonly INorledexApi api;
    /// <summary>
    /// "FT" plus these eight characters fits the nvarchar(20) Codigo of the document tables.
    /// </summary>
    private readonly string unique = Guid.NewGuid().ToString("N").Substring(0, 8);

    public NorledexApiTests(Host host) => api = host.Api;

    /// <summary>
    /// Line i gets Quantidade i + 1.5, so three articles give 1.5, 2.5 and 3.5.
    /// </summary>
    private SbsDocumentoComercial Documento(string serie, DateTime data, params string[] artigos) => new SbsDocumentoComercial
    {
        Codigo = "FT" + unique, Serie = serie, Ano = 2026, Data = data, Cliente = "C1",
        Linhas = artigos.Select((a, i) => new SbsDocumentoComercialLin { Artigo = a, Descricao = "Artigo " + a, Quantidade = i + 1.5m, Preco = 9.99m }).ToList(),
    };

    /// <summary>
    /// Both rowversion arrays are 8 bytes, so their hyphenated hex strings line up position by
    /// position and compare in byte order.
    /// </summary>
    private static int Compare(byte[] a, byte[] b) => BitConverter.ToString(a).CompareTo(BitConverter.ToString(b));

    [Fact]
    public void DocumentoInsertGivesTheNextNumberAndDocumentoGetReadsItBackWithItsLines()
    {
        var first = Documento("A", new DateTime(2026, 3, 1), "X1");
        var doc = Documento("A", new DateTime(2026, 3, 2, 10, 30, 0), "X1", "X2", "X3");
        Assert.Equal(EnumResultType.Ok, api.DocumentoInsert(ref first).Type);
        var res = api.DocumentoInsert(ref doc);

        // The document type is new to this run, so the first document gets 1 and the second gets
        // 2.
        Assert.Equal((1, 2, "2"), (first.Numero, doc.Numero, res.Message));
        var read = api.DocumentoGet(doc.Codigo, 2, "A", 2026);
        Assert.Equal((doc.Data, "C1"), (read.Data, read.Cliente));
        // The 0.## format drops trailing zeros, so a stored 1.5000 prints as 1.5.
        Assert.Equal(new[] { "X1:1.5:9.99", "X2:2.5:9.99", "X3:3.5:9.99" }, read.Linhas.Select(l => $"{l.Artigo}:{l.Quantidade:0.##}:{l.Preco}"));
        // Number 3 was never inserted.
        Assert.Null(api.DocumentoGet(doc.Codigo, 3, "A", 2026));
    }

    [Fact]
    public void DocumentoInsertExStoresTheJsonDocumentAndAnswersItsNumber()
    {
        // Header carries no lines, so the one line comes from the array, without Descricao; as the
        // first document in series J it gets number 1.
        var res = api.DocumentoInsertEx("{\"Codigo\":\"FT" + unique + "\",\"Serie\":\"J\",\"Ano\":2026,\"Data\":\"2026-05-04T00:00:00\",\"Cliente\":\"C2\"}",
            "[{\"Artigo\":\"J1\",\"Quantidade\":2,\"Preco\":3.5}]");

        Assert.Equal((EnumResultType.Ok, "1"), (res.Type, res.Message));
        Assert.Equal(3.5m, api.DocumentoGet("FT" + unique, 1, "J", 2026).Linhas.Single().Preco);
    }

    [Fact]
    public void UnreadableJsonIsAnErrWrittenToSysLog()
    {
        var res = api.DocumentoInsertEx("{not json", "[]");

        Assert.Equal(EnumResultType.Err, res.Type);
        var logged = new SbsLogger(ConfigurationManager.ConnectionStrings["Norledex"].ConnectionString, "", "").ReadEntryLast("NorledexApi", -1);
        // The logged text is expected to be the returned message with its apostrophes removed.
        Assert.Equal((res.Message.Replace("'", ""), 1), (logged.Message, logged.Tipo));
    }

    [Fact]
    public void DocumentosUltimaDataAnswersTheLatestDateOfTheTypeAndSeries()
    {
        // The dates are inserted out of order, and the 2025 one is also filed under Ano 2026;
        // DocumentosUltimaData filters only by type and series, so the answer is 2026-02-01.
        foreach (var data in new[] { new DateTime(2026, 1, 9), new DateTime(2026, 2, 1), new DateTime(2025, 12, 31) })
        {
            var doc = Documento("U", data);
            api.DocumentoInsert(ref doc);
        }

        Assert.Equal("2026-02-01", api.DocumentosUltimaData("FT" + unique, "U").Message);
        Assert.Equal("", api.DocumentosUltimaData("FT" + unique, "none").Message);
    }

    [Fact]
    public void ADocumentBuiltThroughTheServiceComesBackWithEachAddedLine()
    {
        var doc = api.DocumentoAlocar();
        Assert.Equal((DateTime.Today, DateTime.Today.Year, 0), (doc.Data, doc.Ano, doc.Linhas.Count));
        foreach (var artigo in new[] { "L1", "L2" })
        {
            var ln = api.DocumentoAlocarLinha();
            ln.Artigo = artigo;
            // The ref parameter brings back the document with the new line, and the next call
            // sends that document again.
            Assert.Equal(EnumResultType.Ok, api.DocumentoAdicionarLinha(ref doc, ln).Type);
        }

        Assert.Equal(new[] { "L1", "L2" }, doc.Linhas.Select(l => l.Artigo));
    }

    [Fact]
    public void ClientsAreFoundByCodePhoneAndTaxNumber()
    {
        var cliente = api.ClienteCreate();
        cliente.Codigo = "G" + unique;
        cliente.Nome = "Ana";
        cliente.Telef = "T" + unique;
        cliente.Nif = "N" + unique;
        Assert.Equal(EnumResultType.Ok, api.ClienteInsert(cliente).Type);

        Assert.Equal("Ana", api.ClienteGet("G" + unique).Nome);
        Assert.Equal("G" + unique, api.ClientePorTelefoneGet("T" + unique).Codigo);
        Assert.Equal("G" + unique, api.ClientePorNifGet("N" + unique).Codigo);
        Assert.Null(api.ClienteGet("none" + unique));
        // Inserting the same Codigo again breaks the primary key.
        Assert.Equal(EnumResultType.Err, api.ClienteInsert(cliente).Type);
    }

    [Fact]
    public void ClienteInsertExGivesTheNextNumericCode()
    {
        var first = api.ClienteInsertEx("Rui", "Rua 1", "Porto", "4000", "22", "123", "rui@example.org");
        var second = api.ClienteInsertEx("Eva", null, null, null, null, null, null);

        Assert.Equal(("Rui", "Porto", "rui@example.org"), (first.Nome, first.Localidade, first.Email));
        Assert.Equal(8, first.Versao.Length);
        // The codes are consecutive only if nothing else inserted a numeric code between the two
        // calls.
        Assert.Equal(long.Parse(first.Codigo) + 1, long.Parse(second.Codigo));
    }

    [Fact]
    public void AnUpdateChangesTheClientAndGivesItANewerRowVersion()
    {
        // other is inserted first, so after the updates only before has a higher Versao than
        // other.
        var other = api.ClienteInsertEx("Outro", null, null, null, null, null, null);
        var before = api.ClienteInsertEx("Luis", null, null, null, null, null, null);
        before.Morada = "Rua 2";
        Assert.Equal(EnumResultType.Ok, api.ClienteUpdate(before).Type);
        Assert.Equal(EnumResultType.Ok, api.ClienteUpdateEx(before.Codigo, "Luís", "Rua 3", null, null, null, null, null).Type);

        var after = api.ClienteGet(before.Codigo);
        Assert.Equal(("Luís", "Rua 3"), (after.Nome, after.Morada));
        Assert.True(Compare(after.Versao, before.Versao) > 0);
        // Holds only while no other client is written in the meantime.
        Assert.Equal(before.Codigo, api.ClientesUltimoAlteradoGet().Codigo);
        Assert.Equal(new[] { before.Codigo }, api.ClientesAlteradosGet(0, other.Versao).Select(c => c.Codigo));
        // A null start lists from the beginning, cut to 2 rows.
        Assert.Equal(2, api.ClientesAlteradosGet(2, null).Count);
        Assert.Equal(EnumResultType.Err, api.ClienteUpdateEx("none" + unique, "X", null, null, null, null, null, null).Type);
    }

    [Fact]
    public void ClientesGetPagesByCode()
    {
        // The clients are inserted out of order, but results follow Codigo order, and "P…-" sorts
        // before "P…-1" because it is its prefix.
        foreach (var n in new[] { "3", "1", "2" })
            api.ClienteInsert(new SbsCliente { Codigo = "P" + unique + "-" + n, Nome = n });

        Assert.Equal(new[] { "1", "2" }, api.ClientesGet("P" + unique + "-", 2).Select(c => c.Nome));
        Assert.Equal("3", api.ClientesGet("P" + unique + "-2", 1).Single().Nome);
        // MaxElementos 0 means all rows; no code after "-3" carries this prefix.
        Assert.DoesNotContain(api.ClientesGet("P" + unique + "-3", 0), c => c.Codigo.StartsWith("P" + unique));
    }
}
