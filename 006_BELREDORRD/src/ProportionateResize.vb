'****************************************************************************
'* Module Name : ProportionateResize                                        *
'* Module Type : Windows Form                                               *
'* Description : This module is to resize the form with proportion         *
'* Create Date : 22th may 2013                                              *
'* Modify Date : None                                                       *
'* Framework   : .net Framework 4.0                                         *
'* Ide         : Visual Studio 2010 Ultimate                                *
'****************************************************************************
Imports BELREDOR.Plugin
Imports System.Runtime.InteropServices
Imports System.ComponentModel
''' <summary>
''' Form that keeps the widthRatio:heightRatio shape while the user drags any edge or corner.
''' </summary>
Public Class ProportionateResize


    <StructLayout(LayoutKind.Sequential)>
    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' Only the quotient of the two ratios matters; 6 and 4 give a 3:2 shape.
    ''' </summary>
    Private widthRatio As Double = 6
    Private heightRatio As Double = 4

    'Position to which resize may occur
    'constants for resize porpose
    Private Const WM_SIZING As Integer = &H214 '532
    ''' <summary>
    ''' Windows encodes corners as sums of these: top-left 4, top-right 5, bottom-left 7,
    ''' bottom-right 8. The Select cases rely on that.
    ''' </summary>
    Private Const WMSZ_LEFT As Integer = 1
    Private Const WMSZ_RIGHT As Integer = 2
    Private Const WMSZ_TOP As Integer = 3
    Private Const WMSZ_BOTTOM As Integer = 6
    Private Const WM_NULL As Integer = &H0 '0

    ''' <summary>
    ''' Starts at the default 3:2 shape, so a width of 600 gives a height of 400.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        'Make form have proper size
        Height = heightRatio * Width / widthRatio

        SetMaxSize()

        ENABLE_RESIZE = True
        lblTitle.Tag = "M"
    End Sub

    ''' <summary>
    ''' Locks the current size as the ratio. An 800x450 form gives 8 and 4.5, which is 16:9.
    ''' </summary>
    Public Sub CalculateRatio(ByVal rowCount As Short, ByVal colCount As Short)
        widthRatio = Width / 100
        heightRatio = Height / 100

        SetMaxSize()
    End Sub

    ''' <summary>
    ''' Caps width at the screen's working area and height at the matching ratio, so 1920 wide at
    ''' 3:2 gives 1280.
    ''' </summary>
    Private Sub SetMaxSize()
        MaximumSize = New Size(My.Computer.Screen.WorkingArea.Width, heightRatio * My.Computer.Screen.WorkingArea.Width / widthRatio)
    End Sub

    'This function will allow resize, only with saving proportion
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Try
            'checking for sizing message
            If m.Msg = WM_SIZING Then

                'creating rectangle instance
                Dim rc As RECT = CType(Marshal.PtrToStructure(m.LParam, GetType(RECT)), RECT)

                'Select edge
                Select Case m.WParam.ToInt32()
                    ' Side edges change only the width, so the bottom is recomputed. Top and
                    ' bottom edges move the right side instead.
                    Case WMSZ_LEFT, WMSZ_RIGHT
                        'Caclulate right and bottom
                        rc.Bottom = rc.Top + CInt(heightRatio * (rc.Right - rc.Left) / widthRatio)
                        Exit Select
                    Case WMSZ_TOP, WMSZ_BOTTOM
                        'Calculate left and right
                        rc.Right = rc.Left + CInt(widthRatio * (rc.Bottom - rc.Top) / heightRatio)
                        Exit Select
                    Case WMSZ_BOTTOM + WMSZ_RIGHT, WMSZ_BOTTOM + WMSZ_LEFT
                        'Calculate bottom
                        rc.Bottom = rc.Top + CInt(heightRatio * (rc.Right - rc.Left) / widthRatio)
                        Exit Select
                    ' Dragging the top-left corner moves the left edge, so the right edge stays
                    ' where it is.
                    Case WMSZ_TOP + WMSZ_LEFT
                        'Calculate left
                        rc.Left = rc.Right - CInt(widthRatio * (rc.Bottom - rc.Top) / heightRatio)
                        Exit Select
                    Case WMSZ_TOP + WMSZ_RIGHT
                        'Calculate Right
                        rc.Right = rc.Left + CInt(widthRatio * (rc.Bottom - rc.Top) / heightRatio)
                        Exit Select
                End Select
                ' Writing the adjusted rectangle back into lParam is what makes Windows use it as
                ' the new window bounds.
                Marshal.StructureToPtr(rc, m.LParam, True)
            End If

            'again sending same message to base class
            MyBase.WndProc(m)
        Catch e As Exception
            DebugLog.Write(e)
        End Try
    End Sub

End Class
