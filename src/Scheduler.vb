' Loads the enabled warehouse plugins from SYS_CFG rows and runs them one after another. The
' constructor reads rows whose key starts with Warehouse.Prefix and whose CFUSR is empty, then
' builds a plugin from each enabled key's suffix. Execute runs the plugins in load order, logs
' each one's duration and returns how many finished.
Imports Lorvidor.Concept.Tools.AutoStoreReader.Warehouses

Public Class Scheduler

#Region "Fields"

    Private ReadOnly _warehouses As New List(Of Warehouse)

#End Region

#Region "Properties"

    Public ReadOnly Property Warehouses As List(Of Warehouse)
        Get
            Return _warehouses
        End Get
    End Property

#End Region

    Public Sub New()
        Try

            Using cn As New SqlClient.SqlConnection(Main.ConnectionString)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand("SELECT KEYCF, CFVAL FROM SYS_CFG WHERE KEYCF LIKE @KEYCF AND CFUSR = @CFUSR", cn)
                    cmd.Parameters.AddWithValue("@KEYCF", $"{Warehouse.Prefix}%")
                    cmd.Parameters.AddWithValue("@CFUSR", String.Empty)
                    Using dr = Main.SqlHandler.ExecuteReader(cmd)
                        While dr IsNot Nothing AndAlso dr.Read()
                            ' CFVAL must parse as an integer, where 0 means disabled and any other
                            ' value enabled; a non-numeric value throws, which ends loading but
                            ' keeps plugins already added.
                            If Convert.ToBoolean(Convert.ToInt32(dr("CFVAL"))) Then


                                Dim toAdd As Warehouse = Nothing
                                ' For a key of Prefix followed by "Kardex", w is "Kardex". The
                                ' match ignores case, and an unknown suffix leaves toAdd Nothing,
                                ' so that row is skipped.
                                Dim w As String = dr("KEYCF").ToString.Substring(Warehouse.Prefix.Length)
                                Select Case w.ToUpper
                                    Case "MGTITALIA"
                                        toAdd = New MGTItalia(w)
                                    Case "KARDEX"
                                        toAdd = New Kardex(w)
                                End Select
                                If toAdd IsNot Nothing Then _warehouses.Add(toAdd)
                            End If
                        End While
                    End Using
                End Using
            End Using

        Catch ex As Exception

            ' Errors are only logged, so the list may be empty or partial.
            Main.Log.
                [Error](New Core.Diagnostics.Log.Message("Error creating warehouses plugin scheduler"), ex)
        End Try
    End Sub



    Public Function Execute() As Integer
        Dim result As Integer = 0
        ' The Try wraps the whole loop, so one failing plugin stops all later ones, and result
        ' counts only the runs before it.
        Try
            For Each warehouse In _warehouses
                Dim start As Date = DateTime.Now
                warehouse.Execute()
                result += 1
                Dim elapsed As TimeSpan = DateTime.Now.Subtract(start)
                Main.Log.Debug(New Core.Diagnostics.Log.Message("Warehouse plugin executed").Append("warehouse", warehouse.Name).Append(elapsed))
            Next
        Catch ex As Exception
            Main.Log.Error(New Core.Diagnostics.Log.Message("Error executing warehouses plugin scheduler"), ex)
        End Try
        Return result
    End Function

End Class
