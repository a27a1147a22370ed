<%@ Application Inherits="eTollETCapiService.Global_asax" %>
