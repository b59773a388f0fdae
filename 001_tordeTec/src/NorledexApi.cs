/*
 * Serves client and commercial-document records from SQL Server tables, and CreateHost creates any
 * missing tables before it builds the WCF host. Every database operation passes a lambda to Db,
 * which opens a new connection for that one call, so calls share no state except the connection
 * string read when the type is initialized. Commands go through Cmd, which binds values by
 * position as @p0, @p1 and so on, so the order of arguments must follow the placeholders in the
 * SQL. A new document gets the next number in its type, series and year, and a new client with no
 * code gets the highest numeric code plus one; the allocation methods only build objects and never
 * use the database. Client lists page either by Codigo or by the rowversion column Versao.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data.SqlClient;
using System.Linq;
using System.ServiceModel;
using velvovoSBSEntities;

namespace tordeTec
{
    /// <summary>
    /// INorledexApi over the SQL Server database of the connection string Norledex. An operation that
    /// fails writes its reason to SysLog and returns an Err result, or null where it returns an entity.
    /// </summary>
    public class NorledexApi : INorledexApi
    {
        /// <summary>
        /// Read once, when the class is first used; if App.config has no Norledex entry the indexer
        /// gives null and every use of the class then fails with a TypeInitializationException.
        /// </summary>
        private static readonly string ConnStr = ConfigurationManager.ConnectionStrings["Norledex"].ConnectionString;
        /// <summary>
        /// Clientes reads these columns by position, ordinals 0 to 8, so any reordering here must
        /// be matched there, and Versao has to stay at 8.
        /// </summary>
        private const string ClienteCols = "Codigo, Nome, Morada, Localidade, CPostal, Telef, Nif, Email, Versao";
        /// <summary>
        /// The placeholders fix the argument order as Codigo, Serie, Ano, Numero, which differs
        /// from DocumentoGet's parameter order, so callers pass the values rearranged.
        /// </summary>
        private const string DocKey = "Codigo = @p0 AND Serie = @p1 AND Ano = @p2 AND Numero = @p3";
        /// <summary>
        /// CreateHost takes the third space-separated word of each statement as the table name, so
        /// each statement must begin "CREATE TABLE Name ". SQL Server fills the rowversion column
        /// Versao on every insert and update, and ClientesUltimoAlteradoGet and
        /// ClientesAlteradosGet depend on it.
        /// </summary>
        private static readonly string[] Tables =
        {
            "CREATE TABLE Clientes (Codigo nvarchar(50) NOT NULL PRIMARY KEY, Nome nvarchar(250), Morada nvarchar(250), Localidade nvarchar(100), CPostal nvarchar(20), Telef nvarchar(50), Nif nvarchar(20), Email nvarchar(250), Versao rowversion)",
            "CREATE TABLE Documentos (Codigo nvarchar(20) NOT NULL, Serie nvarchar(20) NOT NULL, Ano int NOT NULL, Numero int NOT NULL, Data datetime NOT NULL, Cliente nvarchar(50), PRIMARY KEY (Codigo, Serie, Ano, Numero))",
            "CREATE TABLE DocumentosLinhas (Codigo nvarchar(20) NOT NULL, Serie nvarchar(20) NOT NULL, Ano int NOT NULL, Numero int NOT NULL, Linha int NOT NULL, Artigo nvarchar(50), Descricao nvarchar(250), Quantidade decimal(18,4), Preco decimal(18,4), PRIMARY KEY (Codigo, Serie, Ano, Numero, Linha))",
        };

        /// <summary>
        /// Creates the tables that are missing and the host of the service, configured from App.config.
        /// </summary>
        public static ServiceHost CreateHost()
        {
            using (var cn = new SqlConnection(ConnStr))
            {
                cn.Open();
                // The restriction array is catalog, owner, table name and table type; for "CREATE
                // TABLE Clientes (..." the name is "Clientes". An existing table is left
                // unchanged, so a column added to a statement here never reaches a table created
                // earlier.
                foreach (var sql in Tables)
                    if (cn.GetSchema("Tables", new[] { null, null, sql.Split(' ')[2], null }).Rows.Count == 0)
                        new SqlCommand(sql, cn).ExecuteNonQuery();
            }
            // The host is returned unopened, and Program and the tests call Open themselves.
            return new ServiceHost(typeof(NorledexApi));
        }

        //Documentos
        public SbsDocumentoComercial DocumentoGet(string Codigo, int Numero, string Serie, int Ano)
        {
            // With no failed handler, a database error also gives null, which is the same answer
            // as for a document that does not exist.
            return Db(cn =>
            {
                SbsDocumentoComercial doc = null;
                // A NULL Cliente becomes null through the as cast instead of throwing.
                using (var r = Cmd(cn, "SELECT Data, Cliente FROM Documentos WHERE " + DocKey, Codigo, Serie, Ano, Numero).ExecuteReader())
                    if (r.Read())
                        doc = new SbsDocumentoComercial { Codigo = Codigo, Serie = Serie, Ano = Ano, Numero = Numero, Data = r.GetDateTime(0), Cliente = r[1] as string, Linhas = new List<SbsDocumentoComercialLin>() };
                // Lines are read only when a header was found. Ordering by Linha returns them in
                // the order Insert stored them, because Insert numbers them from 1 in list order.
                if (doc != null)
                    using (var r = Cmd(cn, "SELECT Artigo, Descricao, Quantidade, Preco FROM DocumentosLinhas WHERE " + DocKey + " ORDER BY Linha", Codigo, Serie, Ano, Numero).ExecuteReader())
                        while (r.Read())
                            doc.Linhas.Add(new SbsDocumentoComercialLin { Artigo = r[0] as string, Descricao = r[1] as string, Quantidade = r.GetDecimal(2), Preco = r.GetDecimal(3) });
                return doc;
            });
        }

        /// <summary>
        /// A lambda cannot capture a ref parameter, so the reference is copied to a local. Insert
        /// sets Numero on that same object, so Doc goes back to the WCF caller with the new number.
        /// </summary>
        public SbsResult DocumentoInsert(ref SbsDocumentoComercial Doc)
        {
            var doc = Doc;
            return Db(cn => Insert(cn, doc), Err);
        }

        /// <summary>
        /// Header is the document without its lines, and Linhas is a JSON array of lines that
        /// replaces any Linhas in Header. Unreadable JSON, or a Header of null, throws inside Db
        /// and becomes an Err result logged to SysLog.
        /// </summary>
        public SbsResult DocumentoInsertEx(String Header, String Linhas)
        {
            return Db(cn =>
            {
                var doc = JsonConvert.DeserializeObject<SbsDocumentoComercial>(Header);
                doc.Linhas = JsonConvert.DeserializeObject<List<SbsDocumentoComercialLin>>(Linhas);
                return Insert(cn, doc);
            }, Err);
        }

        public SbsResult DocumentosUltimaData(string TipoDoc, string Serie)
        {
            return Db(cn =>
            {
                // ExecuteScalar gives null when no row matches, and that is answered as an empty
                // Message; otherwise the latest date comes back as yyyy-MM-dd, e.g. "2026-02-01".
                // Ano is not filtered, so the latest date is taken over all years.
                var data = Cmd(cn, "SELECT TOP 1 Data FROM Documentos WHERE Codigo = @p0 AND Serie = @p1 ORDER BY Data DESC", TipoDoc, Serie).ExecuteScalar();
                return new SbsResult { Message = data == null ? "" : ((DateTime)data).ToString("yyyy-MM-dd") };
            }, Err);
        }

        public SbsDocumentoComercial DocumentoAlocar()
        {
            // Only fills defaults: today's date at midnight and its year. Codigo, Serie and
            // Cliente stay null and Numero stays 0 until the caller sets them and calls
            // DocumentoInsert.
            return new SbsDocumentoComercial { Data = DateTime.Today, Ano = DateTime.Today.Year, Linhas = new List<SbsDocumentoComercialLin>() };
        }

        public SbsDocumentoComercialLin DocumentoAlocarLinha()
        {
            return new SbsDocumentoComercialLin();
        }

        /// <summary>
        /// Works on the caller's object without the database; the ref lets WCF return the document
        /// with the added line.
        /// </summary>
        public SbsResult DocumentoAdicionarLinha(ref SbsDocumentoComercial Doc, SbsDocumentoComercialLin ln)
        {
            if (Doc.Linhas == null) Doc.Linhas = new List<SbsDocumentoComercialLin>();
            Doc.Linhas.Add(ln);
            return new SbsResult();
        }

        //Clientes
        public SbsCliente ClienteGet(string Codigo)
        {
            // A client that is not found and a failed query both give null.
            return Db(cn => ClienteBy(cn, "Codigo", Codigo));
        }

        public SbsCliente ClientePorTelefoneGet(string Telef)
        {
            return Db(cn => ClienteBy(cn, "Telef", Telef));
        }

        public SbsCliente ClientePorNifGet(string Nif)
        {
            return Db(cn => ClienteBy(cn, "Nif", Nif));
        }

        public SbsCliente ClienteCreate()
        {
            return new SbsCliente();
        }

        /// <summary>
        /// A Codigo already in the table breaks the primary key and comes back as Err; an empty
        /// Codigo is assigned by Insert.
        /// </summary>
        public SbsResult ClienteInsert(SbsCliente Cliente)
        {
            return Db(cn => Insert(cn, Cliente), Err);
        }

        /// <summary>
        /// Reads the row back after inserting, so the answer carries the assigned Codigo and the
        /// server's Versao; on any failure the answer is null.
        /// </summary>
        public SbsCliente ClienteInsertEx(String Nome, String Morada, String Localidade, String CPostal, String Telef, String Nif, String email)
        {
            var cliente = new SbsCliente { Nome = Nome, Morada = Morada, Localidade = Localidade, CPostal = CPostal, Telef = Telef, Nif = Nif, Email = email };
            return Db(cn =>
            {
                Insert(cn, cliente);
                return ClienteBy(cn, "Codigo", cliente.Codigo);
            });
        }

        public SbsResult ClienteUpdate(SbsCliente Cliente)
        {
            return Db(cn =>
            {
                // @p0 is the key and @p1 to @p7 are the columns, so every column is overwritten
                // and a null property clears its column. When no row is affected the code does not
                // exist, and the exception makes Db log it and answer Err.
                if (Cmd(cn, "UPDATE Clientes SET Nome = @p1, Morada = @p2, Localidade = @p3, CPostal = @p4, Telef = @p5, Nif = @p6, Email = @p7 WHERE Codigo = @p0",
                        Cliente.Codigo, Cliente.Nome, Cliente.Morada, Cliente.Localidade, Cliente.CPostal, Cliente.Telef, Cliente.Nif, Cliente.Email).ExecuteNonQuery() == 0)
                    throw new Exception("Cliente " + Cliente.Codigo + " não existe.");
                return new SbsResult();
            }, Err);
        }

        public SbsResult ClienteUpdateEx(String Codigo, String Nome, String Morada, String Localidade, String CPostal, String Telef, String Nif, String email)
        {
            // Null arguments store NULL, since ClienteUpdate writes every column.
            return ClienteUpdate(new SbsCliente { Codigo = Codigo, Nome = Nome, Morada = Morada, Localidade = Localidade, CPostal = CPostal, Telef = Telef, Nif = Nif, Email = email });
        }

        public List<SbsCliente> ClientesGet(String DesdeExclusive, int MaxElementos)
        {
            // Codigo is compared as text, so "10" sorts before "9". To page, pass the last Codigo
            // of one page as the start of the next: with P-1, P-2 and P-3, start "P-" with 2 gives
            // P-1 and P-2, then start "P-2" gives P-3.
            return Db(cn => Clientes(cn, "SELECT TOP (@p0) " + ClienteCols + " FROM Clientes WHERE Codigo > @p1 ORDER BY Codigo", Max(MaxElementos), DesdeExclusive ?? ""));
        }

        public SbsCliente ClientesUltimoAlteradoGet()
        {
            return Db(cn => Clientes(cn, "SELECT TOP 1 " + ClienteCols + " FROM Clientes ORDER BY Versao DESC").FirstOrDefault());
        }

        public List<SbsCliente> ClientesAlteradosGet(int MaxElementos, Byte[] Desde)
        {
            // Rows come in ascending Versao, so the last item's Versao is the start for the next
            // call; a null start is sent as an empty byte array.
            return Db(cn => Clientes(cn, "SELECT TOP (@p0) " + ClienteCols + " FROM Clientes WHERE Versao > @p1 ORDER BY Versao", Max(MaxElementos), Desde ?? new byte[0]));
        }

        private static SbsResult Insert(SqlConnection cn, SbsDocumentoComercial doc)
        {
            // Takes the next number within the same Codigo, Serie and Ano, starting at 1: with
            // numbers 1 and 2 stored, the new one is 3. Ano comes from the document, not from
            // Data.
            doc.Numero = Convert.ToInt32(Cmd(cn, "SELECT COALESCE(MAX(Numero), 0) + 1 FROM Documentos WHERE Codigo = @p0 AND Serie = @p1 AND Ano = @p2", doc.Codigo, doc.Serie, doc.Ano).ExecuteScalar());
            Cmd(cn, "INSERT INTO Documentos (Codigo, Serie, Ano, Numero, Data, Cliente) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", doc.Codigo, doc.Serie, doc.Ano, doc.Numero, doc.Data, doc.Cliente).ExecuteNonQuery();
            // Lines are stored as 1, 2, 3 in list order; a null Linhas stores the header alone.
            int linha = 0;
            foreach (var ln in doc.Linhas ?? new List<SbsDocumentoComercialLin>())
                Cmd(cn, "INSERT INTO DocumentosLinhas (Codigo, Serie, Ano, Numero, Linha, Artigo, Descricao, Quantidade, Preco) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                    doc.Codigo, doc.Serie, doc.Ano, doc.Numero, ++linha, ln.Artigo, ln.Descricao, ln.Quantidade, ln.Preco).ExecuteNonQuery();
            // Answers the assigned number as text, e.g. "2", for DocumentoInsert and
            // DocumentoInsertEx.
            return new SbsResult { Message = doc.Numero.ToString() };
        }

        /// <summary>
        /// Stores the client; an empty Codigo gets the highest numeric code plus one.
        /// </summary>
        private static SbsResult Insert(SqlConnection cn, SbsCliente c)
        {
            // Scans every code and skips those that are not whole numbers: codes "7", "G1" and
            // "12" give "13", and no numeric code gives "1". The code is written back into c,
            // where ClienteInsertEx reads it.
            if (string.IsNullOrEmpty(c.Codigo))
            {
                long max = 0;
                using (var r = Cmd(cn, "SELECT Codigo FROM Clientes").ExecuteReader())
                    while (r.Read())
                        if (long.TryParse(r.GetString(0), out long n) && n > max) max = n;
                c.Codigo = (max + 1).ToString();
            }
            Cmd(cn, "INSERT INTO Clientes (Codigo, Nome, Morada, Localidade, CPostal, Telef, Nif, Email) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                c.Codigo, c.Nome, c.Morada, c.Localidade, c.CPostal, c.Telef, c.Nif, c.Email).ExecuteNonQuery();
            return new SbsResult();
        }

        private static SbsCliente ClienteBy(SqlConnection cn, string column, string value)
        {
            // The column name is joined into the SQL, so only the fixed names the callers use may
            // be passed. Telef and Nif are not unique, so when several clients match, the lowest
            // Codigo is returned.
            return Clientes(cn, "SELECT TOP 1 " + ClienteCols + " FROM Clientes WHERE " + column + " = @p0 ORDER BY Codigo", value).FirstOrDefault();
        }

        private static List<SbsCliente> Clientes(SqlConnection cn, string sql, params object[] values)
        {
            var res = new List<SbsCliente>();
            using (var r = Cmd(cn, sql, values).ExecuteReader())
                while (r.Read())
                    res.Add(new SbsCliente { Codigo = r[0] as string, Nome = r[1] as string, Morada = r[2] as string, Localidade = r[3] as string, CPostal = r[4] as string, Telef = r[5] as string, Nif = r[6] as string, Email = r[7] as string, Versao = r[8] as byte[] });
            return res;
        }

        /// <summary>
        /// MaxElementos &lt;= 0 means all, as in SbsLogger.ReadEntrys.
        /// </summary>
        private static int Max(int MaxElementos)
        {
            // int.MaxValue goes into TOP, which then returns every row.
            return MaxElementos > 0 ? MaxElementos : int.MaxValue;
        }

        private static SqlCommand Cmd(SqlConnection cn, string sql, params object[] values)
        {
            var cmd = new SqlCommand(sql, cn);
            // A parameter whose value is null is treated by SqlClient as not supplied and fails
            // the command, so null is sent as DBNull.Value.
            for (int i = 0; i < values.Length; i++)
                cmd.Parameters.AddWithValue("@p" + i, values[i] ?? DBNull.Value);
            return cmd;
        }

        private static SbsResult Err(Exception ex)
        {
            return new SbsResult { Type = EnumResultType.Err, Message = ex.Message };
        }

        /// <summary>
        /// Runs the job on an open connection; a failure is written to SysLog and answered by failed.
        /// </summary>
        private static T Db<T>(Func<SqlConnection, T> job, Func<Exception, T> failed = null)
        {
            // The connection is disposed before the catch runs, so the logger uses its own
            // connection. Without failed, the default of T is returned, which is null for entities
            // and lists.
            try
            {
                using (var cn = new SqlConnection(ConnStr))
                {
                    cn.Open();
                    return job(cn);
                }
            }
            catch (Exception ex)
            {
                // Environment.UserName is the account running the service, not the WCF caller.
                new SbsLogger(ConnStr, "NorledexApi", Environment.UserName).WriteEntry(ex.Message, SbsLogger.LogEntryType.EntryError);
                return failed == null ? default(T) : failed(ex);
            }
        }
    }
}
