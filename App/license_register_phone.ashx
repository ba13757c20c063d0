<%@ WebHandler Class="license_register_phone" %>
