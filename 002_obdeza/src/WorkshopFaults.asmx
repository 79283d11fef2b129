<%@ WebService Language="VB" CodeBehind="WorkshopFaults.asmx.vb" Class="obdeza.WorkshopFaults" %>
