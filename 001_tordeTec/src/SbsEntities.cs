/*
 * Plain data classes that NorledexApi sends over WCF and fills column by column from the Clientes,
 * Documentos and DocumentosLinhas tables. A document and its lines share the key Codigo, Serie,
 * Ano, Numero, which the line class does not repeat; a line's position in Linhas gives its Linha
 * number.
 */
using System;
using System.Collections.Generic;

namespace velvovoSBSEntities
{
    public class SbsCliente
    {
        public string Codigo { get; set; }
        public string Nome { get; set; }
        public string Morada { get; set; }
        public string Localidade { get; set; }
        public string CPostal { get; set; }
        public string Telef { get; set; }
        public string Nif { get; set; }
        public string Email { get; set; }
        /// <summary>
        /// Row version that SQL Server gives the client each time it is stored.
        /// </summary>
        public byte[] Versao { get; set; }
    }

    public class SbsDocumentoComercial
    {
        /// <summary>
        /// The document type.
        /// </summary>
        public string Codigo { get; set; }
        public string Serie { get; set; }
        public int Ano { get; set; }
        public int Numero { get; set; }
        public DateTime Data { get; set; }
        /// <summary>
        /// The client's Codigo.
        /// </summary>
        public string Cliente { get; set; }
        /// <summary>
        /// May be null; Insert then stores no lines, and DocumentoAdicionarLinha creates the list
        /// first.
        /// </summary>
        public List<SbsDocumentoComercialLin> Linhas { get; set; }
    }

    public class SbsDocumentoComercialLin
    {
        public string Artigo { get; set; }
        public string Descricao { get; set; }
        public decimal Quantidade { get; set; }
        public decimal Preco { get; set; }
    }
}
