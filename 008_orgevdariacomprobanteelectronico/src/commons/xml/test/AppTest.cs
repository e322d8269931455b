/*
 * Runs one fixed call to SignatureBean.executeDllLog, passing a source XML path, a destination XML
 * path, a JKS keystore path and three further strings; args is never read.
 */
using org.evdaria.comprobanteelectronico.model.xml.ctr;

namespace org.evdaria.comprobanteelectronico.commons.xml.test {
    public class AppTest : global::java.lang.Object {
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [global::IKVM.Attributes.LineNumberTable(7)]
        public AppTest() {
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [global::IKVM.Attributes.LineNumberTable(new byte[] { 159, 155, 102, 102, 108, 47, 198 })]
        [global::IKVM.Attributes.Throws(new string[] {
            "java.lang.Exception"})]
        public static void main(string[] args) {
            // All paths are absolute Windows literals, so pointing the run at other files means
            // editing these strings.
            string filenameOrigen = @"C:\archivosFirmados\20000000001-03-B002-3863.xml";
            SignatureBean firmador = new SignatureBean();
            string destino = @"C:\archivosFirmados\finales\20000000001-03-B002-3863-evdaria3.xml";
            // Arguments go in the order source, destination, keystore, then the three strings;
            // nothing is caught, so any exception from this call ends main.
            firmador.executeDllLog(filenameOrigen, destino, @"C:\archivosFirmados\firmas\firma_EVDARIA\almacen.jks", "YOUR_CERTIFICATE_ID", "YOUR_KEYSTORE_PASSWORD", "YOUR_KEY_PASSWORD");
        }
    }
}
