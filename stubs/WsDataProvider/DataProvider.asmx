<%-- Stand-in for the data-provider web service: the class is compiled in WsDataProvider.dll. --%>
<%@ WebService Class="WsDataProvider.DataProvider, WsDataProvider" %>
