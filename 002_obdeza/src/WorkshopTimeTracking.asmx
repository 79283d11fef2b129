<%@ WebService Language="VB" CodeBehind="WorkshopTimeTracking.asmx.vb" Class="obdeza.WorkshopTimeTracking" %>
