' Builds a resource name from the executing assembly's name, so an assembly named App gives
' App.xRecursosApp.xml.
Imports System.Reflection

Module MGeneralRuta

    Public RecursosApp As String = String.Concat(Assembly.GetExecutingAssembly().GetName().Name, ".xRecursosApp.xml")

End Module
