<%@ WebHandler Language="C#" Class="licensing_handlers_license_generate_demo, AutoprovLicenseForm" %>
