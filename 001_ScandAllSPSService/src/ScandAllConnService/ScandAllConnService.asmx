<%@ WebService Language="vb" Class="ScandAllConnService.ScandAllConnService" %>
