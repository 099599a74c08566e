<%@ WebService Class="BeldeTix.WebService1" %>
