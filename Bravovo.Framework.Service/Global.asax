<%@ Application Inherits="Bravovo.Framework.Service.Global_asax" %>
