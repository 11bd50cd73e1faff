<%@ WebService Class="Bravovo.Framework.Service.Service" %>
