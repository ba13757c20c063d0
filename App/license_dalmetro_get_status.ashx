<%@ WebHandler Class="license_dalmetro_get_status" %>
