<%@ WebService Language="VB" CodeBehind="StaffMasterData.asmx.vb" Class="obdeza.StaffMasterData" %>
