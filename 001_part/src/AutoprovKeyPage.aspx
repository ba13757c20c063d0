<%@ Page Inherits="AutoprovKeyPage" %>
