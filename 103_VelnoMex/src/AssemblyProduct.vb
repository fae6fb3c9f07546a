' The product's name, which modAppUtils.GetProductName reads from this assembly (the gateway and
' web service credentials, message box titles).
<Assembly: System.Reflection.AssemblyProduct("VelmeVik")>
