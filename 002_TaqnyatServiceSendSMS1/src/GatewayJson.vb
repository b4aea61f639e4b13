' Declares property-only classes for message sending and delivery-report data, with no logic of
' their own; every value, even counts, costs and times, is held as a String.
Imports System.Data.SqlClient
Imports System.Net.Http
Imports Oracle.ManagedDataAccess.Client

''' <summary>
''' Callers must parse accepted, rejected, totalCount and cost before doing arithmetic with them.
''' </summary>
Public Class UserResponse
    Public Property statusCode() As String
    Public Property messageId() As String
    Public Property cost() As String
    Public Property currency() As String
    Public Property totalCount() As String
    Public Property msgLength() As String
    Public Property accepted() As String
    Public Property rejected() As String

End Class


Public Class DlrData
    Public Property recipient() As String
    Public Property msgStatus() As String
    Public Property deliveredTime() As String
End Class

Public Class DlrBody
    ''' <summary>
    ''' recipients is one String rather than a collection.
    ''' </summary>
    Public Property recipients() As String
    Public Property msgId() As String
End Class

Public Class SendClass
    Public Property body() As String
    Public Property recipients() As String
    Public Property sender() As String
    Public Property smsId() As String
End Class

''' <summary>
''' Delivery report answer. ResponseText is not part of the JSON: it keeps the raw answer.
''' </summary>
Public Class DlrResp
    Public Property statusCode() As String
    ''' <summary>
    ''' data has no initializer, so it stays Nothing until assigned.
    ''' </summary>
    Public Property data() As List(Of DlrData)
    Public Property ResponseText() As String
End Class
