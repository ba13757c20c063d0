<%@ WebHandler Class="license_generate_demo" %>
