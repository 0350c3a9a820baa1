' Gives the partial StReports class three helper fields, each created with every new instance;
' Option Strict Off permits late binding and implicit narrowing conversions in this file.
Option Strict Off
Option Explicit On

Imports POSMySQL.Document
Imports POSMySQL.Common
Imports POSMySQL.ICCardControl
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions
Imports BackOfficeClass.GUIFunctions
Imports MySql.Data.MySqlClient
Partial Public Class StReports
    Dim objDB As New CDBUtil
    Dim DateTimeUtil As New MyDateTime
    Dim FormatDocNumber As New FormatText
End Class
