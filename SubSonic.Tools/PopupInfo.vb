' Pairs a popup name with the flag set of generation kinds it offers, fixed by the constructor and
' exposed only through read-only properties.
#Region " Option Statements "

Option Explicit On
Option Strict On
Option Infer Off

#End Region

Friend Structure PopupInfo

#Region " Constructors "

    Public Sub New(ByVal name As String, ByVal options As GenerationKinds)
        _name = name
        _options = options
    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property Options() As GenerationKinds
        Get
            Return _options
        End Get
    End Property

#End Region

#Region " Private Members "

    ''' <summary>
    ''' A default PopupInfo, built without this constructor, leaves _name as Nothing.
    ''' </summary>
    Private _name As String
    Private _options As GenerationKinds

#End Region

End Structure
