<%@ Page Inherits="ixveNex.WebControls.FormShieldImageProvider" %>
