<%@ Application Codebehind="Global.asax.vb" Inherits="CustomerGrid.Global" %>
