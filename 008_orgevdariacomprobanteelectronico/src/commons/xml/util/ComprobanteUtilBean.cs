/*
 * Holds five public string constants whose values are uppercase labels for kinds of document, from
 * INVOICE to VOIDEDDOCUMENTS. The class keeps no state and has only an empty constructor.
 */
using System;
using System.Runtime.CompilerServices;
using IKVM.Attributes;
using IKVM.Runtime;
using javax.xml.bind.annotation;


namespace org.evdaria.comprobanteelectronico.commons.xml.util
{
	public class ComprobanteUtilBean : java.lang.Object
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(3)]
		public ComprobanteUtilBean()
		{
		}
		
		public const string FACTURA_TEXT = "INVOICE";
		
		public const string NOTA_CREDITO_TEXT = "CREDITNOTE";
		
		public const string NOTA_DEBITO_TEXT = "DEBITNOTE";
		
		public const string BOLETA_TEXT = "SUMMARYDOCUMENTS";
		
		public const string COMPROBANTES_NO_EMITIDOS_TEXT = "VOIDEDDOCUMENTS";
	}
}
