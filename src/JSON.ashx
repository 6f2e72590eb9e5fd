<%@ WebHandler Language="VB" CodeBehind="JSON.ashx.vb" Class="VelsaVel.JSON" %>
