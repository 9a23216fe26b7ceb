' Declares plain value-type records with public fields, one structure per kind of data, plus a
' delegate signature that carries an Integer and a String. None of the structures has a
' constructor or method, so a new instance starts with every Integer at zero and every String as
' Nothing until code assigns it. Because they are Structures, assigning one or passing it ByVal
' copies every field, so changing the copy leaves the original untouched.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Kcommon
Imports Microsoft.Web.WebView2.Core
Imports AngleSharp
Imports AngleSharp.Html.Parser
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Collections.Concurrent
Imports BoatRaceCom.BoatRaceDataAccess.ComputerizedPredictionInfoStruct

Partial Public Class BoatRaceDataAccess
    Implements IDisposable

    ''' <summary>
    ''' The seven String fields match, by name and type, the last seven fields of KekkaInfoStruct,
    ''' but the two are separate types, so moving values between them takes one assignment per
    ''' field.
    ''' </summary>
    Public Structure ChokuzenInfoStruct
        Public tenko As String
        Public hako As String
        Public kazamuki1 As String
        Public kazamuki2 As String
        Public fusoku As String
        Public kion As String
        Public suion As String
    End Structure

    ''' <summary>
    ''' The slot counts are fixed in the type, four cp2Rkaime and six cp3Rkaime, rather than a
    ''' collection, so code picks a slot by field name and any slot never set stays Nothing.
    ''' </summary>
    Public Structure ComputerizedPredictionInfoStruct
        Public cpRate As Integer
        Public cp2Rkaime1 As String
        Public cp2Rkaime2 As String
        Public cp2Rkaime3 As String
        Public cp2Rkaime4 As String
        Public cp3Rkaime1 As String
        Public cp3Rkaime2 As String
        Public cp3Rkaime3 As String
        Public cp3Rkaime4 As String
        Public cp3Rkaime5 As String
        Public cp3Rkaime6 As String
    End Structure

    ''' <summary>
    ''' A handler attached to an event of this delegate type must take exactly an Integer followed
    ''' by a String.
    ''' </summary>
    Public Delegate Sub ConcurrencyChangedEventHandler(pConcurrency As Integer, pRiyu As String)

    ''' <summary>
    ''' kikanFrom and kikanTo are Strings, so the type enforces no date format or ordering between
    ''' them.
    ''' </summary>
    Public Structure FantechoStruct
        Public kikan As String
        Public torokuBango As String
        Public kikanFrom As String
        Public kikanTo As String
        Public naiyo As String
    End Structure

    Public Structure KekkaInfoStruct
        Public kakuteiFlg As Integer
        ''' <summary>
        ''' Six Teiban slots and six ShinnyuTeiban slots, numbered 1 to 6 in parallel.
        ''' </summary>
        Public kekkaTeiban1 As String
        Public kekkaTeiban2 As String
        Public kekkaTeiban3 As String
        Public kekkaTeiban4 As String
        Public kekkaTeiban5 As String
        Public kekkaTeiban6 As String
        Public kekkaShinnyuTeiban1 As String
        Public kekkaShinnyuTeiban2 As String
        Public kekkaShinnyuTeiban3 As String
        Public kekkaShinnyuTeiban4 As String
        Public kekkaShinnyuTeiban5 As String
        Public kekkaShinnyuTeiban6 As String
        ''' <summary>
        ''' Groups 1 to 7 each get one Fuseiritsu and one Tokubarai Integer, and the digit matches
        ''' the kekkaN prefix of the Kumiban fields below.
        ''' </summary>
        Public kekka1Fuseiritsu As Integer
        Public kekka2Fuseiritsu As Integer
        Public kekka3Fuseiritsu As Integer
        Public kekka4Fuseiritsu As Integer
        Public kekka5Fuseiritsu As Integer
        Public kekka6Fuseiritsu As Integer
        Public kekka7Fuseiritsu As Integer
        Public kekka1Tokubarai As Integer
        Public kekka2Tokubarai As Integer
        Public kekka3Tokubarai As Integer
        Public kekka4Tokubarai As Integer
        Public kekka5Tokubarai As Integer
        Public kekka6Tokubarai As Integer
        Public kekka7Tokubarai As Integer
        ''' <summary>
        ''' The Kumiban slot count differs by group: 2, 3, 2, 2, 5, 2, 2 for groups 1 to 7. Every
        ''' slot has a Haraimodoshi field, but only groups 3 to 7 also have Ninkii, so
        ''' kekka2Kumiban1Ninkii does not exist.
        ''' </summary>
        Public kekka1Kumiban1 As String
        Public kekka1Kumiban1Haraimodoshi As String
        Public kekka1Kumiban2 As String
        Public kekka1Kumiban2Haraimodoshi As String
        Public kekka2Kumiban1 As String
        Public kekka2Kumiban1Haraimodoshi As String
        Public kekka2Kumiban2 As String
        Public kekka2Kumiban2Haraimodoshi As String
        Public kekka2Kumiban3 As String
        Public kekka2Kumiban3Haraimodoshi As String
        Public kekka3Kumiban1 As String
        Public kekka3Kumiban1Haraimodoshi As String
        Public kekka3Kumiban1Ninkii As String
        Public kekka3Kumiban2 As String
        Public kekka3Kumiban2Haraimodoshi As String
        Public kekka3Kumiban2Ninkii As String
        Public kekka4Kumiban1 As String
        Public kekka4Kumiban1Haraimodoshi As String
        Public kekka4Kumiban1Ninkii As String
        Public kekka4Kumiban2 As String
        Public kekka4Kumiban2Haraimodoshi As String
        Public kekka4Kumiban2Ninkii As String
        Public kekka5Kumiban1 As String
        Public kekka5Kumiban1Haraimodoshi As String
        Public kekka5Kumiban1Ninkii As String
        Public kekka5Kumiban2 As String
        Public kekka5Kumiban2Haraimodoshi As String
        Public kekka5Kumiban2Ninkii As String
        Public kekka5Kumiban3 As String
        Public kekka5Kumiban3Haraimodoshi As String
        Public kekka5Kumiban3Ninkii As String
        Public kekka5Kumiban4 As String
        Public kekka5Kumiban4Haraimodoshi As String
        Public kekka5Kumiban4Ninkii As String
        Public kekka5Kumiban5 As String
        Public kekka5Kumiban5Haraimodoshi As String
        Public kekka5Kumiban5Ninkii As String
        Public kekka6Kumiban1 As String
        Public kekka6Kumiban1Haraimodoshi As String
        Public kekka6Kumiban1Ninkii As String
        Public kekka6Kumiban2 As String
        Public kekka6Kumiban2Haraimodoshi As String
        Public kekka6Kumiban2Ninkii As String
        Public kekka7Kumiban1 As String
        Public kekka7Kumiban1Haraimodoshi As String
        Public kekka7Kumiban1Ninkii As String
        Public kekka7Kumiban2 As String
        Public kekka7Kumiban2Haraimodoshi As String
        Public kekka7Kumiban2Ninkii As String
        Public henkan As String
        Public kimarite As String
        Public tenko As String
        Public hako As String
        Public kazamuki1 As String
        Public kazamuki2 As String
        Public fusoku As String
        Public kion As String
        Public suion As String
    End Structure

    ''' <summary>
    ''' Seven parallel sets share the digit N: hatsubaiFlgN as an Integer, oddsNTime and oddsN as
    ''' Strings; code reading set 3 must use all three fields ending in 3.
    ''' </summary>
    Public Structure OddsInfoStruct
        Public hatsubaiFlg1 As Integer
        Public hatsubaiFlg2 As Integer
        Public hatsubaiFlg3 As Integer
        Public hatsubaiFlg4 As Integer
        Public hatsubaiFlg5 As Integer
        Public hatsubaiFlg6 As Integer
        Public hatsubaiFlg7 As Integer
        Public odds1Time As String
        Public odds2Time As String
        Public odds3Time As String
        Public odds4Time As String
        Public odds5Time As String
        Public odds6Time As String
        Public odds7Time As String
        Public odds1 As String
        Public odds2 As String
        Public odds3 As String
        Public odds4 As String
        Public odds5 As String
        Public odds6 As String
        Public odds7 As String
    End Structure

End Class
