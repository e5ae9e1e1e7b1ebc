' Two classes with the same layout each keep a window handle and five path strings (name,
' extension, format, directory and full path) behind properties. The constructor only stores the
' handle, and every string starts empty. Directory is the only writable property. Its setter
' accepts a value only when that folder exists on disk at the time it is set. The two classes
' share no state.
Option Strict On
Option Explicit On

Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOAnalysis

    Friend Class UTNewRaster

#Region "Class Member Variables"

        ''' <summary>
        ''' Window handle given to the constructor, narrowed from IntPtr to Integer by CInt.
        ''' </summary>
        Private _hWnd As Integer
        Private sName As String = ""
        Private sFormat As String = ""
        Private sNameExt As String = ""
        Private sDir As String = ""
        Private sFullPath As String = ""

#End Region

#Region "Class Constructor"

        Friend Sub New(ByVal hWnd As System.IntPtr)
            _hWnd = CInt(hWnd)
        End Sub

#End Region

#Region "Class Properties"

        Friend ReadOnly Property Name() As String
            Get
                Name = sName
            End Get
        End Property

        Friend ReadOnly Property NameWithExtension() As String
            Get
                ' Name and extension are joined as they are, with no separator added between them.
                NameWithExtension = sName & sNameExt
            End Get
        End Property

        Friend ReadOnly Property Format() As String
            Get
                Format = sFormat
            End Get
        End Property

        Friend Property Directory() As String
            Get
                Directory = sDir
            End Get
            Set(ByVal Value As String)
                ' A path that does not exist is dropped without an error, so the getter keeps
                ' returning the previous value.
                If IO.Directory.Exists(Value) = True Then
                    sDir = Value
                End If
            End Set
        End Property

        Friend ReadOnly Property FullPath() As String
            Get
                FullPath = sFullPath
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Same members and rules as UTNewRaster; each instance holds its own strings.
    ''' </summary>
    Friend Class UTNewVector

#Region "Class Member Variables"

        Private _hWnd As Integer
        Private sName As String = ""
        Private sFormat As String = ""
        Private sNameExt As String = ""
        Private sDir As String = ""
        Private sFullpath As String = ""

#End Region

#Region "Class Constructor"

        Friend Sub New(ByVal hWnd As System.IntPtr)
            _hWnd = CInt(hWnd)
        End Sub

#End Region

#Region "Class Properties"

        Friend ReadOnly Property Name() As String
            Get
                Name = sName
            End Get
        End Property

        Friend ReadOnly Property NameWithExtension() As String
            Get
                NameWithExtension = sName & sNameExt
            End Get
        End Property

        Friend ReadOnly Property Format() As String
            Get
                Format = sFormat
            End Get
        End Property

        Friend Property Directory() As String
            Get
                Directory = sDir
            End Get
            Set(ByVal Value As String)
                ' Same rule as in UTNewRaster: a missing folder leaves the old value in place.
                If IO.Directory.Exists(Value) = True Then
                    sDir = Value
                End If
            End Set
        End Property

        Friend ReadOnly Property FullPath() As String
            Get
                FullPath = sFullpath
            End Get
        End Property

#End Region

    End Class

End Namespace
