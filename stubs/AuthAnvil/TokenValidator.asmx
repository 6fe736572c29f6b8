<%@ WebService Class="AuthAnvil.TokenValidator" %>
