<%@ WebService Class="WsDataProvider.DataProvider, WsDataProvider" %>
