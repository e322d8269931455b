<%@ WebService Language="VB" Class="eReceptor_WS.WSComprobante" %>
