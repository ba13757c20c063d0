<%@ WebHandler Class="license_reset_lite" %>
