' Stand-in for the SolidWorks API: SolidWorks is a CAD system that is not on these machines.
' Only the types and members that DranoRo calls, under the API's own names, with a plain state.

Namespace SolidWorks.Interop.swpublished
    Public Interface SwAddin
        Function ConnectToSW(ByVal ThisSW As Object, ByVal Cookie As Integer) As Boolean
        Function DisconnectFromSW() As Boolean
    End Interface
End Namespace

Namespace SolidWorks.Interop.swconst
    Public Enum swDocumentTypes_e
        swDocNONE
        swDocPART
        swDocASSEMBLY
    End Enum

    Public Enum swUserPreferenceStringValue_e
        swDefaultTemplatePart
    End Enum
End Namespace

Namespace SolidWorks.Interop.sldworks
    Public Interface ICommandManager
    End Interface

    Public Class SldWorks
        Private ReadOnly revision As String
        Private firstDoc, lastDoc As ModelDoc2
        ''' <summary>The object whose methods the menu items name, from SetAddinCallbackInfo.</summary>
        Public CallbackObject As Object
        ''' <summary>The menu items added, "name@menu", with the name of their callback.</summary>
        Public ReadOnly MenuItems As New Dictionary(Of String, String)

        Public Event ActiveDocChangeNotify()
        Public Event DocumentLoadNotify2(ByVal docTitle As String, ByVal docPath As String)
        Public Event FileNewNotify2(ByVal NewDoc As Object, ByVal DocType As Integer, ByVal TemplateName As String)

        Public Sub New(ByVal revision As String)
            Me.revision = revision
        End Sub

        Public Function RevisionNumber() As String
            Return revision
        End Function

        Public Sub SetAddinCallbackInfo(ByVal ClientHandle As Integer, ByVal CallbackInstance As Object, ByVal Cookie As Integer)
            CallbackObject = CallbackInstance
        End Sub

        Public Sub AddMenuItem3(ByVal DocType As Integer, ByVal Cookie As Integer, ByVal MenuItem As String, ByVal Position As Integer, ByVal CallbackFunction As String, ByVal EnableMethod As String, ByVal HintString As String, ByVal BitmapFileName As String)
            MenuItems(MenuItem) = CallbackFunction
        End Sub

        Public Sub RemoveMenu(ByVal DocType As Integer, ByVal MenuItemString As String, ByVal CallbackFcnAndModule As String)
            MenuItems.Remove(MenuItemString)
        End Sub

        Public Function Frame() As Frame
            Return New Frame With {.Items = MenuItems.Keys}
        End Function

        ''' <summary>Opens a document: it becomes the active one and the last that GetFirstDocument walks to.</summary>
        Public Sub Open(ByVal doc As ModelDoc2)
            If firstDoc Is Nothing Then firstDoc = doc Else lastDoc.NextDoc = doc
            lastDoc = doc
        End Sub

        Public ReadOnly Property ActiveDoc As Object
            Get
                Return lastDoc
            End Get
        End Property

        Public Function GetFirstDocument() As Object
            Return firstDoc
        End Function

        ''' <summary>No default template is set here.</summary>
        Public Function GetUserPreferenceStringValue(ByVal UserPreferenceValue As Integer) As String
            Return ""
        End Function

        ''' <summary>Opens a new part.</summary>
        Public Function NewDocument(ByVal TemplateName As String, ByVal PaperSize As Integer, ByVal Width As Double, ByVal Height As Double) As Object
            NewDocument = New ModelDoc2
            Open(NewDocument)
        End Function
    End Class

    Public Class Frame
        Friend Items As IEnumerable(Of String)

        Public Function GetSubMenus(ByVal DocType As Integer, ByVal MenuName As String) As Object
            Return (From i In Items Where i.EndsWith("@" & MenuName) Select i.Remove(i.Length - MenuName.Length - 1)).ToArray()
        End Function

        Public Function GetSubMenuCount(ByVal DocType As Integer, ByVal MenuName As String) As Integer
            Return GetSubMenus(DocType, MenuName).Length
        End Function
    End Class

    Public Class ModelDoc2
        Public Title, PathName As String
        Public ReadOnly FeatureManager As New FeatureManager
        Friend NextDoc As ModelDoc2

        Public Function GetTitle() As String
            Return Title
        End Function

        Public Function GetPathName() As String
            Return PathName
        End Function

        Public Function GetNext() As Object
            Return NextDoc
        End Function

        ''' <summary>Opens a new sketch to edit.</summary>
        Public Sub InsertSketch2(ByVal UpdateEditRebuild As Boolean)
            FeatureManager.Sketch = New List(Of Double())
        End Sub

        Public Sub SketchRectangle(ByVal X1 As Double, ByVal Y1 As Double, ByVal Z1 As Double, ByVal X2 As Double, ByVal Y2 As Double, ByVal Z2 As Double, ByVal Group As Boolean)
            FeatureManager.Sketch.Add({X1, Y1, Z1, X2, Y2, Z2})
        End Sub
    End Class

    Public Class FeatureManager
        ''' <summary>The sketch being edited, its rectangles by corners; Nothing when none is.</summary>
        Public Sketch As List(Of Double())
        ''' <summary>The extrusions made: the sketch extruded and the depth.</summary>
        Public ReadOnly Extrusions As New List(Of Tuple(Of List(Of Double()), Double))

        ''' <summary>Extrudes the sketch being edited by D1, and closes it.</summary>
        Public Function FeatureExtrusion(ByVal Sd As Boolean, ByVal Flip As Boolean, ByVal Dir As Boolean, ByVal T1 As Integer, ByVal T2 As Integer, ByVal D1 As Double, ByVal D2 As Double, ByVal ParamArray Options() As Object) As Object
            If Sketch Is Nothing Then Return Nothing
            FeatureExtrusion = Tuple.Create(Sketch, D1)
            Extrusions.Add(FeatureExtrusion)
            Sketch = Nothing
        End Function
    End Class

    ''' <summary>Holds its top-level components only.</summary>
    Public Class AssemblyDoc
        Inherits ModelDoc2
        Public ReadOnly Components As New List(Of Component2)

        Public Function GetComponents(ByVal ToplevelOnly As Boolean) As Object
            Return Components.ToArray()
        End Function
    End Class

    Public Class Component2
        Public Name2 As String
        Friend ReadOnly Mates As New List(Of Mate2)

        Public Function GetMates() As Object
            Return If(Mates.Count = 0, Nothing, Mates.ToArray())
        End Function
    End Class

    ''' <summary>A mate joining components; each of them lists it among its mates.</summary>
    Public Class Mate2
        Private ReadOnly components() As Component2

        Public Sub New(ByVal ParamArray components() As Component2)
            Me.components = components
            For Each c In components
                c.Mates.Add(Me)
            Next
        End Sub

        Public Function GetMateEntityCount() As Integer
            Return components.Length
        End Function

        Public Function MateEntity(ByVal Index As Integer) As MateEntity2
            Return New MateEntity2 With {.ReferenceComponent = components(Index)}
        End Function
    End Class

    Public Class MateEntity2
        Public ReferenceComponent As Component2
    End Class
End Namespace
