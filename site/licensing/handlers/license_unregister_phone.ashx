<%@ WebHandler Language="C#" Class="licensing_handlers_license_unregister_phone, AutoprovLicenseForm" %>
