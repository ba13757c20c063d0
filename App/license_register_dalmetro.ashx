<%@ WebHandler Class="license_register_dalmetro" %>
