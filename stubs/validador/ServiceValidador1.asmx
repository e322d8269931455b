<%@ WebService Language="C#" Class="ServiceValidador1" %>
// Stand-in for the WSValidador web service (002 WSValidador/Reference.vb, ServiceValidador1):
// the maker's own XML validator, which is not part of this code. It answers ValidarComprobante
// over SOAP (namespace http://tempuri.org/) from the XML it is given: each check that the
// document fails is one observation (Codigo, Cadena); CodigoResultado is True when there is none.
// Served on 127.0.0.1:8081 by start.sh; the WSValidadorXML setting points at this file.
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;
using System.Web.Services;
using System.Xml;

public class ENIntegraciones
{
    public string TipoComprobante;
    public string TipoOperacion;
    public string TipoAfectacion;
    public string Caso;
}

public class ENObservacion
{
    public string Codigo;
    public string Cadena;
}

public class ENRValidarComprobante
{
    public bool CodigoResultado;
    public ENObservacion[] ListaObservacion;
}

[WebService(Namespace = "http://tempuri.org/")]
[WebServiceBinding(Name = "ServiceValidador1Soap", Namespace = "http://tempuri.org/")]
public class ServiceValidador1 : WebService
{
    const string Cbc = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2";
    const string Cac = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2";
    const string Ds = "http://www.w3.org/2000/09/xmldsig#";

    [WebMethod]
    public ENRValidarComprobante ValidarComprobante(byte[] ArchivoXML, ENIntegraciones Integraciones)
    {
        List<ENObservacion> lista = new List<ENObservacion>();
        XmlDocument doc = Leer(ArchivoXML, lista);
        if (doc != null)
        {
            XmlNamespaceManager ns = new XmlNamespaceManager(doc.NameTable);
            ns.AddNamespace("cbc", Cbc);
            ns.AddNamespace("cac", Cac);
            ns.AddNamespace("ds", Ds);
            string raiz = doc.DocumentElement.LocalName;
            if (raiz != "Invoice" && raiz != "CreditNote" && raiz != "DebitNote")
                Agregar(lista, "1000", "El documento " + raiz + " no es una factura, boleta ni nota.");
            if (Valor(doc, ns, "/*/cbc:UBLVersionID") != "2.0" && Valor(doc, ns, "/*/cbc:UBLVersionID") != "2.1")
                Agregar(lista, "2074", "La version UBL del documento no es 2.0 ni 2.1.");
            if (!Regex.IsMatch(Valor(doc, ns, "/*/cbc:ID"), "^[FBS0-9][A-Z0-9]{3}-[0-9]{1,8}$"))
                Agregar(lista, "1001", "El ID del documento no tiene el formato serie-numero: " + Valor(doc, ns, "/*/cbc:ID"));
            DateTime fecha;
            if (!DateTime.TryParseExact(Valor(doc, ns, "/*/cbc:IssueDate"), "yyyy-MM-dd", null, System.Globalization.DateTimeStyles.None, out fecha))
                Agregar(lista, "1010", "La fecha de emision no tiene el formato yyyy-MM-dd.");
            if (Valor(doc, ns, "/*/cbc:DocumentCurrencyCode") == "")
                Agregar(lista, "2070", "No se ha consignado la moneda del documento.");
            string ruc = Valor(doc, ns, "/*/cac:AccountingSupplierParty/cac:Party/cac:PartyIdentification/cbc:ID");
            if (ruc == "") ruc = Valor(doc, ns, "/*/cac:AccountingSupplierParty/cbc:CustomerAssignedAccountID");
            if (!Regex.IsMatch(ruc, "^[0-9]{11}$"))
                Agregar(lista, "1034", "El RUC del emisor no tiene 11 digitos: " + ruc);
            if (doc.SelectSingleNode("//ds:Signature/ds:SignatureValue", ns) == null)
                Agregar(lista, "2076", "El documento no esta firmado.");
            if ((raiz == "CreditNote" || raiz == "DebitNote") && doc.SelectSingleNode("/*/cac:BillingReference", ns) == null)
                Agregar(lista, "2524", "La nota no indica el documento que modifica.");
        }
        ENRValidarComprobante respuesta = new ENRValidarComprobante();
        respuesta.ListaObservacion = lista.ToArray();
        respuesta.CodigoResultado = lista.Count == 0;
        return respuesta;
    }

    // The code reads its XML files into an array one byte longer than the file, so a trailing
    // NUL is dropped before parsing, as its own readers do.
    static XmlDocument Leer(byte[] archivo, List<ENObservacion> lista)
    {
        if (archivo == null || archivo.Length == 0)
        {
            Agregar(lista, "0151", "No se ha enviado el archivo XML.");
            return null;
        }
        int largo = archivo.Length;
        while (largo > 0 && archivo[largo - 1] == 0) largo--;
        try
        {
            XmlReaderSettings opciones = new XmlReaderSettings();
            opciones.DtdProcessing = DtdProcessing.Prohibit;
            opciones.XmlResolver = null;
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            using (XmlReader lector = XmlReader.Create(new System.IO.MemoryStream(archivo, 0, largo), opciones))
                doc.Load(lector);
            return doc;
        }
        catch (Exception ex)
        {
            Agregar(lista, "0306", "No se puede leer el archivo XML: " + ex.Message);
            return null;
        }
    }

    static string Valor(XmlDocument doc, XmlNamespaceManager ns, string ruta)
    {
        XmlNode nodo = doc.SelectSingleNode(ruta, ns);
        return nodo == null ? "" : nodo.InnerText.Trim();
    }

    static void Agregar(List<ENObservacion> lista, string codigo, string cadena)
    {
        ENObservacion o = new ENObservacion();
        o.Codigo = codigo;
        o.Cadena = cadena;
        lista.Add(o);
    }
}
