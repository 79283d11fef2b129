<%@ WebService Language="VB" CodeBehind="SupplierMasterData.asmx.vb" Class="obdeza.SupplierMasterData" %>
