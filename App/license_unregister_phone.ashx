<%@ WebHandler Class="license_unregister_phone" %>
