<%@ WebService Language="VB" CodeBehind="WorkshopItems.asmx.vb" Class="obdeza.WorkshopItems" %>
