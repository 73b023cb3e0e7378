' Abstract base for warehouse plugins that loads each plugin's settings from SYS_CFG rows keyed
' AUTOSTOREREADER_<name>_NN_<setting> and groups them by the two-digit NN index. Subclasses read
' settings through the default indexed property, which falls back to a supplied default, and
' change them with UpdateConfig, which updates memory and also saves through ConceptHelper. The
' constructor depends on Main's ConnectionString, SqlHandler, Log and ConceptHelper already being
' set.
Imports Lorvidor.Concept.Database
Imports Lorvidor.Core.Diagnostics
Imports Lorvidor.Database.SqlClient

Public MustInherit Class Warehouse
    Public MustOverride Sub Execute()
    ''' <summary>
    ''' Outer key is the two-digit index from the config key, and the inner dictionary maps setting
    ''' name to value.
    ''' </summary>
    Private ReadOnly _config As Dictionary(Of Integer, Dictionary(Of String, String))
    Private _Name As String = ""

    Public ReadOnly Property Name As String
        Get
            Return Me._Name
        End Get
    End Property

    Public Shared ReadOnly Property Prefix As String
        Get
            Return "AUTOSTOREREADER_WAREHOUSE_"
        End Get
    End Property

    Protected ReadOnly Property PluginPrefix As String
        Get
            Return "AUTOSTOREREADER_" + Me._Name
        End Get
    End Property

    ''' <summary>
    ''' Returns the default when either the index or the setting is absent; for plugin "A", Item(2,
    ''' "Host") reads row AUTOSTOREREADER_A_02_Host.
    ''' </summary>
    Protected Default ReadOnly Property Item(ByVal index As Integer, ByVal configName As String, Optional ByVal [default] As String = "") As String
        Get
            Dim conf As Dictionary(Of String, String) = Nothing

            If _config.TryGetValue(index, conf) Then
                Dim value As String = ""

                If conf.TryGetValue(configName, value) Then Return value
            End If

            Return [default]
        End Get
    End Property

    Protected Sub UpdateConfig(index As Integer, configName As String, value As String)
        Dim conf As Dictionary(Of String, String) = Nothing

        If _config.TryGetValue(index, conf) Then

            If conf.ContainsKey(configName) Then
                conf(configName) = value
            Else
                conf.Add(configName, value)
            End If
        Else
            conf = New Dictionary(Of String, String)()
            conf.Add(configName, value)
            _config.Add(index, conf)
        End If

        ' Persists using the same key layout the constructor loads, so index 3 and setting "Port"
        ' on plugin "A" save as AUTOSTOREREADER_A_03_Port.
        ConceptHelper.SaveConfig(PluginPrefix + "_" + index.ToString("00") + "_" + configName, String.Empty, value, "Lorvidor Services")
    End Sub

    Protected Sub New(ByVal name As String)
        Try
            Me._Name = name
            _config = New Dictionary(Of Integer, Dictionary(Of String, String))()
            Dim lastIndex As Integer = -1

            Using conn As New SqlClient.SqlConnection(ConnectionString)
                conn.Open()

                ' Sorting by key keeps all rows of one index together, which the lastIndex
                ' grouping below depends on; an index seen again after a different one would hit
                ' Add on an existing key and throw.
                Const query As String = "SELECT KEYCF, CFVAL FROM SYS_CFG WHERE KEYCF Like @KEYCF ESCAPE @ESCAPE ORDER BY KEYCF"

                Using cmd As New SqlClient.SqlCommand(query, conn)
                    ' Underscores are escaped because LIKE treats them as single-character
                    ' wildcards, and [0-9][0-9] requires exactly two digits after the name.
                    cmd.Parameters.AddWithValue("@KEYCF", "AUTOSTOREREADER\_" + Me._Name + "\_[0-9][0-9]\_%")
                    cmd.Parameters.AddWithValue("@ESCAPE", "\")

                    Using reader As SqlClient.SqlDataReader = SqlHandler.ExecuteReader(cmd)
                        Dim cf As Dictionary(Of String, String)

                        While reader IsNot Nothing AndAlso reader.Read()
                            Dim key As String = reader("KEYCF").ToString
                            ' For name "A" the prefix "AUTOSTOREREADER_A_" is 18 characters, so
                            ' key AUTOSTOREREADER_A_02_Host yields index 2 and, skipping 21
                            ' characters, setting "Host".
                            Dim index As Integer = Convert.ToInt32(key.Substring((PluginPrefix + "_").Length, 2))
                            Dim configName As String = key.Substring((PluginPrefix + "_00_").Length)

                            If index <> lastIndex Then
                                cf = New Dictionary(Of String, String) From {
                            {configName, reader("CFVAL").ToString}
                        }
                                _config.Add(index, cf)
                                lastIndex = index
                            Else

                                ' A setting repeated within one index makes Add throw, which the
                                ' catch below logs.
                                _config(index).Add(configName, reader("CFVAL").ToString)
                            End If
                        End While
                    End Using
                End Using
            End Using

            Dim logMsg As New Log.Message("Warehouse plugin added")

            logMsg.Append("name", name)
            Log.Log(logMsg)
        Catch ex As Exception
            ' Errors are logged and not rethrown, so the plugin still exists with whatever
            ' settings were loaded before the failure.
            Log.Error(New Log.Message("Error creating warehouse plugin").Append("name", name), ex)
        End Try
    End Sub
End Class
