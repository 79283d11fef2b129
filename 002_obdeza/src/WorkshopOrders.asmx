<%@ WebService Language="VB" CodeBehind="WorkshopOrders.asmx.vb" Class="obdeza.WorkshopOrders" %>
