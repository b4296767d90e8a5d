' Stand-in for SOLIDWORKS's SldWorks (SolidWorks.Interop.sldworks): SOLIDWORKS, a CAD system, is
' not here. It reports the revision it was started with, records the menu items that an add-in adds,
' and reads a file's save history from the file itself.
Imports System.IO

Namespace SolidWorks.Interop.sldworks

    Public Class SldWorks
        Private ReadOnly revision As String

        ''' <summary>"item@menu" and its callback name, as AddMenuItem3 and AddMenuItem4 recorded them.</summary>
        Public ReadOnly MenuItems As New Dictionary(Of String, String)

        ''' <summary>The object whose methods the menu callbacks name.</summary>
        Public CallbackObject As Object

        Public Sub New(revision As String)
            Me.revision = revision
        End Sub

        Public Function RevisionNumber() As String
            Return revision
        End Function

        Public Sub SetAddinCallbackInfo(moduleHandle As Long, handler As Object, cookie As Integer)
            CallbackObject = handler
        End Sub

        Public Sub AddMenuItem4(docType As Integer, cookie As Integer, menuItem As String, position As Integer, callbackFcnAndModule As String, updateCallbackFcnAndModule As String, hintString As String, bitmapFilePath As String)
            MenuItems(menuItem) = callbackFcnAndModule
        End Sub

        Public Sub AddMenuItem3(docType As Integer, cookie As Integer, menuItem As String, position As Integer, callbackFcnAndModule As String, updateCallbackFcnAndModule As String, hintString As String, bitmapFilePath As String)
            MenuItems(menuItem) = callbackFcnAndModule
        End Sub

        Public Sub RemoveMenu(docType As Integer, menuItemString As String, callbackFcnAndModule As String)
            MenuItems.Remove(menuItemString)
        End Sub

        Public Function Frame() As Frame
            Return New Frame(Me)
        End Function

        ''' <summary>Each non-empty line of the file is one entry, code[year/day,...].</summary>
        Public Function VersionHistory(fileName As String) As Object
            Return File.ReadAllLines(fileName).Where(Function(line) line.Trim() <> "").ToArray()
        End Function
    End Class

    Public Class Frame
        Private ReadOnly app As SldWorks

        Friend Sub New(app As SldWorks)
            Me.app = app
        End Sub

        Public Function GetSubMenuCount(docType As Integer, menuName As String) As Integer
            Return GetSubMenus(docType, menuName).Length
        End Function

        Public Function GetSubMenus(docType As Integer, menuName As String) As String()
            Return app.MenuItems.Keys.Where(Function(k) k.EndsWith("@" & menuName)).
                Select(Function(k) k.Substring(0, k.Length - menuName.Length - 1)).ToArray()
        End Function
    End Class

End Namespace
