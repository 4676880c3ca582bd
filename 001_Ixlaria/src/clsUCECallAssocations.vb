' Declares an empty class under strict and explicit compile options.
Option Strict On
Option Explicit On
Imports System.Data.Odbc
Imports System.Windows.Forms

Public Class clsUCECallAssocations
End Class
