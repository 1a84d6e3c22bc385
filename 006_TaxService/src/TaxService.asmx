<%@ WebService Language="C#" CodeBehind="TaxService.asmx.cs" Class="TaxService.TaxService" %>
