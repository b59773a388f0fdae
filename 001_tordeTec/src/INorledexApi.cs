/*
 * Defines a WCF service contract for reading and writing commercial documents and clients.
 * Operations exchange velvovoSBSEntities types or plain strings, and most writes report their
 * outcome as an SbsResult.
 */
using tordeTec;
using velvovoSBSEntities;
using System;
using System.Collections.Generic;
using System.ServiceModel;

namespace tordeTec
{
    [ServiceContract]
    public interface INorledexApi
    {

        //Documentos
        [OperationContract]
        SbsDocumentoComercial DocumentoGet(string Codigo, int Numero, string Serie, int Ano);
        [OperationContract]
        SbsResult DocumentoInsert(ref SbsDocumentoComercial Doc);
        [OperationContract]
        SbsResult DocumentoInsertEx(String Header, String Linhas);
        [OperationContract]
        SbsResult DocumentosUltimaData(string TipoDoc, string Serie);
        [OperationContract]
        SbsDocumentoComercial DocumentoAlocar();
        [OperationContract]
        SbsDocumentoComercialLin DocumentoAlocarLinha();
        [OperationContract]
        SbsResult DocumentoAdicionarLinha(ref SbsDocumentoComercial Doc, SbsDocumentoComercialLin ln);

        //Clientes
        [OperationContract]
        SbsCliente ClienteGet(string Codigo);
        [OperationContract]
        SbsCliente ClientePorTelefoneGet(string Telef);
        [OperationContract]
        SbsCliente ClientePorNifGet(string Nif);
        [OperationContract]
        SbsCliente ClienteCreate();
        [OperationContract]
        SbsResult ClienteInsert(SbsCliente Cliente);
        [OperationContract]
        SbsCliente ClienteInsertEx(String Nome, String Morada, String Localidade, String CPostal, String Telef, String Nif, String email);
        [OperationContract]
        SbsResult ClienteUpdate(SbsCliente Cliente);
        [OperationContract]
        SbsResult ClienteUpdateEx(String Codigo, String Nome, String Morada, String Localidade, String CPostal, String Telef, String Nif, String email);
        [OperationContract]
        List<SbsCliente> ClientesGet(String DesdeExclusive, int MaxElementos);
        [OperationContract]
        SbsCliente ClientesUltimoAlteradoGet();
        [OperationContract]
        List<SbsCliente> ClientesAlteradosGet(int MaxElementos, Byte[] Desde);

    }
}
