<%@ Application Inherits="AlraTec.PoS.WebAPI.WebApiApplication" %>
