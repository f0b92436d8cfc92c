' Stand-in for Siemens NX's NXOpen API, which exists only inside an NX install. It holds only the
' members that VersLib calls and what a caller needs to make them; every answer comes from what
' its caller gave it.
Imports System
Imports System.Collections.Generic

Namespace NXOpen
    Public Enum Tag As UInteger
        Null = 0
    End Enum
    ''' <summary>
    ''' Each new object takes the next free tag and stays known by it, so UFSession can answer for it.
    ''' </summary>
    Public Class TaggedObject
        Friend Shared objs As New Dictionary(Of Tag, TaggedObject)
        Private _tag As Tag
        Public Sub New()
            SyncLock objs
                _tag = CType(objs.Count + 1, Tag)
                objs.Add(_tag, Me)
            End SyncLock
        End Sub
        Public ReadOnly Property Tag() As Tag
            Get
                Return _tag
            End Get
        End Property
    End Class
    Public Class BasePart
        Inherits TaggedObject
        Public Structure HistoryEventInformation
            Public Version As Integer
            Public Time As String
            Public Program As String
            Public Sub New(ByVal version As Integer, ByVal time As String, ByVal program As String)
                Me.Version = version
                Me.Time = time
                Me.Program = program
            End Sub
        End Structure
        Private _fullpath As String
        Private _history() As HistoryEventInformation
        Friend lastmodified As Integer
        Friend modified As Boolean
        ''' <summary>
        ''' In NXOpen, parts come from the session rather than from a public constructor; here the
        ''' caller sets the path, the history and the values that UFPart reports for this part's
        ''' tag.
        ''' </summary>
        Public Sub New(ByVal fullpath As String, ByVal history() As HistoryEventInformation, Optional ByVal lastmodified As Integer = 0, Optional ByVal modified As Boolean = False)
            _fullpath = fullpath
            _history = history
            Me.lastmodified = lastmodified
            Me.modified = modified
        End Sub
        Public ReadOnly Property FullPath() As String
            Get
                Return _fullpath
            End Get
        End Property
        Public ReadOnly Property Leaf() As String
            Get
                Return IO.Path.GetFileNameWithoutExtension(_fullpath)
            End Get
        End Property
        Public Function GetHistoryInformation() As HistoryEventInformation()
            Return _history
        End Function
    End Class
    ''' <summary>
    ''' NX's session environment is the process environment here.
    ''' </summary>
    Public Class Session
        Public Function GetEnvironmentVariableValue(ByVal name As String) As String
            Return Environment.GetEnvironmentVariable(name)
        End Function
    End Class
    Public Class UI
    End Class
    Public Class NXException
        Inherits Exception
        Private _errorcode As Integer
        Public Sub New(ByVal errorcode As Integer)
            _errorcode = errorcode
        End Sub
        Public ReadOnly Property ErrorCode() As Integer
            Get
                Return _errorcode
            End Get
        End Property
    End Class
End Namespace

Namespace NXOpen.UF
    Public Class UFSession
        Private _uf As UFUF
        Private _part As New UFPart
        Private _obj As New UFObj
        ''' <summary>
        ''' NXOpen gives the session through UFSession.GetUFSession, and its GetRelease reports the
        ''' running release; this stub takes the release string here and GetRelease returns it
        ''' unchanged.
        ''' </summary>
        Public Sub New(ByVal release As String)
            _uf = New UFUF(release)
        End Sub
        Public ReadOnly Property UF() As UFUF
            Get
                Return _uf
            End Get
        End Property
        Public ReadOnly Property Part() As UFPart
            Get
                Return _part
            End Get
        End Property
        Public ReadOnly Property Obj() As UFObj
            Get
                Return _obj
            End Get
        End Property
    End Class
    Public Class UFUF
        Private _release As String
        Friend Sub New(ByVal release As String)
            _release = release
        End Sub
        Public Sub GetRelease(ByRef release As String)
            release = _release
        End Sub
    End Class
    Public Class UFPart
        Public Sub AskLastModifiedVersion(ByVal part As Tag, ByRef version As Integer)
            version = CType(TaggedObject.objs(part), BasePart).lastmodified
        End Sub
        Public Function IsModified(ByVal part As Tag) As Boolean
            Return CType(TaggedObject.objs(part), BasePart).modified
        End Function
    End Class
    Public Class UFObj
        Public Function AskStatus(ByVal obj As Tag) As Integer
            If TaggedObject.objs.ContainsKey(obj) Then Return 3
            Return 0
        End Function
    End Class
End Namespace
