<%-- ClassName keeps the class compiled from this file apart from ASP.global_asax, which it inherits. --%>
<%@ Application Inherits="ASP.global_asax" ClassName="Site" %>
