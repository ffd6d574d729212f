Imports System.Data.SqlClient

Module Abilitazioni
    ''' <summary>
    ''' Reads the agenda privileges of one user in one studio from the Abilitazioni table. It
    ''' returns the structure through the function-name variable, so on any failure the caller gets
    ''' a default myTipoAgenda with every Boolean False and every SottoTipoAgenda at 0.
    ''' </summary>
    Public Function myAbilitazioniAgenda(parCn As SqlClient.SqlConnection, ByVal parStudio As String, ByVal parUtente As String) As myTipoAgenda

        Dim cmdReader As SqlDataReader = Nothing
        Try
            Dim cmd As SqlCommand
            Dim myQuery As String

            'ricostruisce i privilegi dell'utente
            myQuery = "SELECT AgendaAbilitato, AgendaInserisci, AgendaVediVaria, AgendaElimina, AgendaEsporta, AgendaVediPrivati" _
                & " FROM Abilitazioni WHERE CodStudio=@CodStudio AND Utente=@Utente"
            cmd = New SqlCommand(myQuery, parCn)
            cmd.Parameters.AddWithValue("@CodStudio", parStudio)
            ' A Nothing user is sent as an empty string, so it can only match rows whose Utente is
            ' empty.
            cmd.Parameters.AddWithValue("@Utente", If(parUtente, String.Empty))
            cmdReader = cmd.ExecuteReader
            ' The return of Read is ignored. With no matching row the Item access below throws,
            ' the catch returns the defaults and Finally closes the reader.
            cmdReader.Read()

            If IsDBNull(cmdReader.Item("AgendaAbilitato")) Then
                ' A null AgendaAbilitato leaves the other fields at their defaults too.
                myAbilitazioniAgenda.Abilitato = False
            Else
                ' Fields are filled one by one into the return variable, so a failing conversion
                ' keeps earlier fields. For example, a DBNull in AgendaEsporta after Abilitato is
                ' set to True returns Abilitato True with everything else at its default.
                myAbilitazioniAgenda.Abilitato = cmdReader.Item("AgendaAbilitato")
                myAbilitazioniAgenda.Esporta = cmdReader.Item("AgendaEsporta")
                myAbilitazioniAgenda.VediMotPrivati = cmdReader.Item("AgendaVediPrivati")
                ' The stored number converts straight to SottoTipoAgenda, so 3 becomes
                ' SoloSigleSpecificate.
                myAbilitazioniAgenda.Inserimento = cmdReader.Item("AgendaInserisci")
                myAbilitazioniAgenda.VisualizzaVaria = cmdReader.Item("AgendaVediVaria")
                myAbilitazioniAgenda.Elimina = cmdReader.Item("AgendaElimina")
            End If

        Catch ex As Exception
            ' The exception is logged and not rethrown, so callers cannot tell a missing row from
            ' a user without privileges.
            ScriviLog(ex.Message, ex.StackTrace, "x")
        Finally
            If cmdReader IsNot Nothing Then cmdReader.Close()
        End Try

    End Function

    Public Structure myTipoAgenda
        Public Abilitato As Boolean
        Public Inserimento As Abilitazioni.SottoTipoAgenda
        Public VisualizzaVaria As Abilitazioni.SottoTipoAgenda
        Public Elimina As Abilitazioni.SottoTipoAgenda
        Public Esporta As Boolean
        Public VediMotPrivati As Boolean
    End Structure

    Public Structure TipoPraticheLimitate
        Dim Limitate As Boolean
        Dim Corrispondente As String
        Dim Cliente As Integer
    End Structure
    Public Structure TipoRubrica
        Dim Abilitato As Boolean
        Dim InserimentoRubrica As Boolean
        Dim VisualizzazioneRubrica As Boolean
        Dim ModificaClienti As EnumDettagliRubrica
        Dim ModificaCorrispondenti As EnumDettagliRubrica
        Dim ModificaFornitori As EnumDettagliRubrica
    End Structure
    Public Structure AbilitazioneSemplice
        Dim Abilitato As Boolean
    End Structure
    Public Structure AbilitazioneComplessa
        Dim Abilitato As Boolean
        Dim SoloVisualizzazione As Boolean
    End Structure
    ''' <summary>
    ''' Values start at 1, so an uninitialised field (0) matches no named member.
    ''' </summary>
    Public Enum EnumDettagliRubrica
        Si = 1
        No = 2
        SoloIndirizzo = 3
    End Enum
    ''' <summary>
    ''' Here too 0, the default of an unfilled myTipoAgenda, is none of Si, No or
    ''' SoloSigleSpecificate.
    ''' </summary>
    Public Enum SottoTipoAgenda
        Si = 1
        No = 2
        SoloSigleSpecificate = 3
    End Enum
End Module
