<%@ WebService Language="VB" CodeBehind="compra.asmx.vb" Class="BraveRel.compra" %>
