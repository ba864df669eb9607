<%@ WebHandler Language="C#" Class="licensing_handlers_license_activate_new_trial, AutoprovLicenseForm" %>
