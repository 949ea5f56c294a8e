<%@ WebHandler Language="C#" Class="licCalc2023_genPDF" %>
