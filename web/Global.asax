<%@ Application Language="C#" Inherits="Global_asax" %>
