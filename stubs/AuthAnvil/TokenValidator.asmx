<%@ WebService Class="TokenValidator" %>
