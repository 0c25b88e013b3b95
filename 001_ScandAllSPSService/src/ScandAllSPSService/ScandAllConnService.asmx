<%@ WebService Language="vb" Class="ScandAllSPSService.ScandAllConnService" %>
