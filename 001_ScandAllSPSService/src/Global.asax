<%@ Application Inherits="ScandAllSPSService.Global" %>
