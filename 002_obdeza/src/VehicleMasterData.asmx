<%@ WebService Language="VB" CodeBehind="VehicleMasterData.asmx.vb" Class="obdeza.VehicleMasterData" %>
