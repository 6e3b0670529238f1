''' <summary>
''' Holds the runtime settings read from the application settings: two connection strings, a temp
''' folder, a zip folder and a timer interval. Loadparameters fills these and also pushes the EDOKA
''' connection string into the module-level globals that clsDBZugriffe reads.
''' </summary>
Public Class ClsParameters

    Private m_EDOKA_Connection As String
    Private m_Journale_Connection As String
    Private m_temp_folder As String
    Private m_timerintervall As Integer
    Private m_zipfolder As String

    Public Sub New()

    End Sub
#Region "Properties"
    Public Property EDOKA_Connection() As String
        Get
            Return m_EDOKA_Connection
        End Get
        Set(value As String)
            m_EDOKA_Connection = value
        End Set
    End Property
    Public Property Journale_Connection() As String
        Get
            Return m_Journale_Connection
        End Get
        Set(value As String)
            m_Journale_Connection = value
        End Set
    End Property
    Public Property Temp_Folder() As String
        Get
            Return m_temp_folder
        End Get
        Set(value As String)
            m_temp_folder = value
        End Set
    End Property
    Public Property TimeIntervall() As Integer
        Get
            Return m_timerintervall
        End Get
        Set(value As Integer)
            m_timerintervall = value
        End Set
    End Property
    Public Property ZipFolder() As String
        Get
            Return m_zipfolder
        End Get
        Set(value As String)
            m_zipfolder = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Must run before any database call, because it sets sConnectionString_edoka and
    ''' conn_edoka.sConnectionString. The Journale string is only stored here. Returns False if
    ''' reading or converting any setting throws.
    ''' </summary>
    Public Function Loadparameters() As Boolean

        Try
            EDOKA_Connection = My.Settings.EDOKA_Connection
            Journale_Connection = My.Settings.Journale_Connectoin
            sConnectionString_edoka = EDOKA_Connection
            conn_edoka.sConnectionString = EDOKA_Connection
            Temp_Folder = My.Settings.Temp_Folder
            ' Converts seconds to milliseconds: a setting of 30 gives 30000 and 1.5 gives 1500.
            ' CDbl parses the value using the current culture.
            TimeIntervall = CInt(CDbl(My.Settings.TimerIntervall_in_Sekunden) * 1000)
            ZipFolder = My.Settings.ZIP_Folder
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
