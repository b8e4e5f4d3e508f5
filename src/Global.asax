<%@ Application CodeBehind="Global.asax.vb" Inherits="openCgm_en.WebApiApplication" %>
