<%@ WebService Language="C#" CodeBehind="WSDL_Pelleno.asmx.cs" Class="RenleTro.WSDL_Pelleno" %>
