' Holds the Twitter app and consumer credentials and the tweet text, and can save them to disk as
' JSON.
Option Explicit On

Imports System.IO
Imports Newtonsoft.Json

Public Class TwitterPostTask
    Private Const CryptoPassword As String = "<crypto-password>"
    Private Const CryptoSalt As String = "<crypto-salt>"
    Private Const CryptoInitVector As String = "<crypto-init-vector>"

    Public Property TwitterAPIKey As String
    Public Property TwitterAPIKeySecret As String

    Public Property ConsumerKey As String
    Public Property ConsumerKeySecret As String

    Public Property TweetBody As String
    Public Property WaitForDebugger As Boolean


    Sub New()
    End Sub

    ''' <summary>
    ''' Sets only the four keys; TweetBody and WaitForDebugger keep their defaults.
    ''' </summary>
    Sub New(appApiKey As String, appApiKeySecret As String,
                   consumerKey As String, consumerKeySecret As String)
        Me.TwitterAPIKey = appApiKey
        Me.TwitterAPIKeySecret = appApiKeySecret

        Me.ConsumerKey = consumerKey
        Me.ConsumerKeySecret = consumerKeySecret
    End Sub

    ''' <summary>
    ''' Serializes every public property with Newtonsoft.Json, including the key secrets, and
    ''' overwrites any existing file at path.
    ''' </summary>
    Sub WriteToFile(path As String)
        File.WriteAllText(path, JsonConvert.SerializeObject(Me))
    End Sub
End Class
