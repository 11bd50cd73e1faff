<%@ WebHandler Class="Bravovo.Framework.Service.FileHandler" %>
