Imports Lorvidor.Core.Diagnostics
Imports Lorvidor.Database

'''
'ATTENZIONE, PER FUNZIONARE NEL DEBUG va configurato il WorkingDirectory (progetti di avvio)
'''

Public NotInheritable Class Main
    Private Sub New()

    End Sub

#Region "Fields"

    ''' <summary>
    ''' Shared fields initialize once, on first use of Main; an exception here makes every later
    ''' access fail too.
    ''' </summary>
    Public Shared ReadOnly Log As New Core.Diagnostics.Log.Log(System.Reflection.Assembly.GetExecutingAssembly)
    Public Shared ReadOnly SqlHandler As SqlHandler = New SqlHandler(New Concept.Database.DatabaseConfig())
    Public Shared ReadOnly ConnectionString As String = Concept.Database.DatabaseConfig.ConnectionStringRead

#End Region


End Class
