Imports System
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime

Namespace DWG_seperate2012
''' <summary>
''' Decides whether the library or the active drawing counts as expired by comparing today's date,
''' or the drawing's create and update times, with the fixed limits in the constants; both functions
''' return False on every call because Exit Function follows the first assignment.
''' </summary>
Module vallatro_expiredCheck
    Private Const EXPIRE_DATE As String = "01-01-2015"
    Private Const EXPIRE_DWG_DATE As Integer = 2457024
    Private Const MD5_Date As String = "680A7085FAC51B58D523D450D0EE1A6A"
    Public Function DLL_Expired() As Boolean
        DLL_Expired = False
        Exit Function

        Err.Clear()
        On Error Resume Next

        Dim Sys_Date, Exp_Date As Object
        Dim MD5_Exp As String
        Exp_Date = CDate(EXPIRE_DATE)
        Sys_Date = Date.Today
        MD5_Exp = MD5.f(vallatro_expiredCheck.EXPIRE_DATE)
        ' DateValue drops any time part, so an expiry date equal to today falls to the Else branch
        ' and counts as expired.
        If DateValue(Exp_Date) > DateValue(Sys_Date) Then
            Call Do_Chaos()
            DLL_Expired = False
        Else
            Call Do_Chaos()
            DLL_Expired = True
        End If
    End Function


    Public Function DWG_Expired() As Boolean
        DWG_Expired = False
        Exit Function
        Err.Clear()
        On Error Resume Next

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        If doc Is Nothing Then
            DWG_Expired = False
            Exit Function
        End If
        Dim db As Database = doc.Database

        ' Both times are read as application system variables rather than from db, and the later
        ' of the two is tested.
        Dim tdupdate As Double = Convert.ToDouble(Application.GetSystemVariable("TDUUPDATE"))
        Dim tducreate As Double = Convert.ToDouble(Application.GetSystemVariable("TDUCREATE"))

        ' A value equal to the limit counts as expired.
        If Math.Max(tdupdate, tducreate) < EXPIRE_DWG_DATE Then
            Call Do_Chaos()
            DWG_Expired = False
        Else
            Call Do_Chaos()
            DWG_Expired = True
        End If
    End Function

    ''' <summary>
    ''' Passes the current time text to MD5.f and keeps the result only in a local.
    ''' </summary>
    Public Sub Do_Chaos()
        Dim Sys_Time, MD5_Time As String
        Sys_Time = Date.Now.ToString()
        MD5_Time = MD5.f(Sys_Time)
    End Sub
End Module
End Namespace
