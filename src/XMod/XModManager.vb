Namespace XMod

    Public Class XModManager

#Region "Constructors"

        Public Sub New()

        End Sub

#End Region

#Region "Private Variables"

        Private _ManagerId As Integer
        Private _Version As Version
        Private _Name As String
        Private _Assembly As String
        Private _DisplayManager As String
        Private _DataManager As String
        Private _ControlManager As String

#End Region

#Region "Public Properties"
        ''' <summary>
        ''' Id of this mananger
        ''' </summary>
        Public Property ManagerId() As Integer
            Get
                Return _ManagerId
            End Get
            Set(ByVal value As Integer)
                _ManagerId = value
            End Set
        End Property

        ''' <summary>
        ''' Version number of this manager
        ''' </summary>
        Public Property Version() As Version
            Get
                Return _Version
            End Get
            Set(ByVal value As Version)
                _Version = value
            End Set
        End Property

        ''' <summary>
        ''' Name of this manager
        ''' </summary>
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        ''' <summary>
        ''' Control assembly of this manager
        ''' </summary>
        Public Property Assembly() As String
            Get
                Return _Assembly
            End Get
            Set(ByVal value As String)
                _Assembly = value
            End Set
        End Property

        ''' <summary>
        ''' Class handling form rendering of this manager
        ''' </summary>
        Public Property DisplayManager() As String
            Get
                Return _DisplayManager
            End Get
            Set(ByVal value As String)
                _DisplayManager = value
            End Set
        End Property

        ''' <summary>
        ''' Class handling data manipulatioon of this manager
        ''' </summary>
        Public Property DataManager() As String
            Get
                Return _DataManager
            End Get
            Set(ByVal value As String)
                _DataManager = value
            End Set
        End Property

        ''' <summary>
        ''' Class handling data control of this manager
        ''' </summary>
        Public Property ControlManager() As String
            Get
                Return _ControlManager
            End Get
            Set(ByVal value As String)
                _ControlManager = value
            End Set
        End Property

#End Region


    End Class

End Namespace
