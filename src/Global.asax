<%@ Application Inherits="BeldeTix.Global_asax" %>
