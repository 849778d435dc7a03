<%@ WebService Language="VB" CodeBehind="DPAPIService.asmx.vb" Class="AlnoVio.DPAPI.Objects.DPAPIService" %>
