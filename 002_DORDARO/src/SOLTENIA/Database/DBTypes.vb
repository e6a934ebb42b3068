' Holds the outcome of a database operation in one generic object: a success flag, a message, a
' row count and a result value of the type parameter. The constructor resets all four through
' their properties, so a new instance reads as not succeeded, with no data, until code sets the
' values.
Imports System.Data.SqlClient

Namespace SOLTENIA.Database
    Public Class DBTypes(Of DBRetTypes)
        '-------------Global Variables-----------
        Private _booISOpOK As Boolean
        Private _strMessage As String
        Private _intRowsCount As Integer
        Private _objDBType As DBRetTypes

        '-------------Class Global Variables-----------
        Sub New()
            InitializeClassGlobals()
        End Sub
        ''' <summary>
        ''' Writes defaults through the properties rather than the fields, so any logic added to a
        ''' setter also runs here.
        ''' </summary>
        Private Sub InitializeClassGlobals() 'Set Default values
            ISOpOK = False
            GetMessage = String.Empty
            GetRows = 0
            ' Nothing gives the type parameter's default value, for example 0 if DBRetTypes is
            ' Integer, rather than a null reference.
            GetDBObject = Nothing
        End Sub

        '-------------Global Objects ------------------
        Property ISOpOK() As Boolean
            Get
                Return _booISOpOK
            End Get
            Set(ByVal Value As Boolean)
                _booISOpOK = Value
            End Set
        End Property
        Property GetMessage() As String
            Get
                Return _strMessage
            End Get
            Set(ByVal Value As String)
                _strMessage = Value
            End Set
        End Property
        Property GetRows() As Integer
            Get
                Return _intRowsCount
            End Get
            Set(ByVal Value As Integer)
                _intRowsCount = Value
            End Set
        End Property
        Property GetDBObject() As DBRetTypes
            Get
                Return _objDBType
            End Get
            Set(ByVal Value As DBRetTypes)
                _objDBType = Value
            End Set
        End Property

    End Class
End Namespace
