<%@ WebService Language="vb" CodeBehind="CSSWebEcom.asmx.vb" Class="CSSWebService1.CSSWebEcom" %>
