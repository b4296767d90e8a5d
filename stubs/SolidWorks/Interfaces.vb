' Stand-in for the rest of the SOLIDWORKS interop and tools assemblies that the add-in uses: the
' add-in interface that SOLIDWORKS calls, its document-type constant and the registration attribute.

Namespace SolidWorks.Interop.swconst
    Public Enum swDocumentTypes_e
        swDocNONE = 0
    End Enum
End Namespace

Namespace SolidWorks.Interop.swpublished
    Public Interface SwAddin
        Function ConnectToSW(ThisSW As Object, Cookie As Integer) As Boolean
        Function DisconnectFromSW() As Boolean
    End Interface
End Namespace

Namespace SolidWorksTools
    <AttributeUsage(AttributeTargets.Class)>
    Public Class SwAddinAttribute
        Inherits Attribute

        Public Property Description As String
        Public Property Title As String
        Public Property LoadAtStartup As Boolean
    End Class
End Namespace
