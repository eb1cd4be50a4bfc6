<%@ Application Language="C#" Inherits="alrotix.Global_asax" %>
