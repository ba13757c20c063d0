<%@ WebHandler Class="license_activate_new_trial" %>
