<%@ WebHandler Language="VB" CodeBehind="FileHandler.ashx.vb" Class="VelsaVel.FileHandler" %>
