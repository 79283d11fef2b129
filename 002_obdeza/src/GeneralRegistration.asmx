<%@ WebService Language="VB" CodeBehind="GeneralRegistration.asmx.vb" Class="obdeza.GeneralRegistration" %>
