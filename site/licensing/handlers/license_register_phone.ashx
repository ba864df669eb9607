<%@ WebHandler Language="C#" Class="licensing_handlers_license_register_phone, AutoprovLicenseForm" %>
