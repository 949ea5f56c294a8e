<%@ WebHandler Language="C#" Class="licenseCalcHardCopies" %>
