<%@ Application Language="vb" CodeBehind="Global.asax.vb" Inherits="UI.BasicData.Web.Global_asax" %>
