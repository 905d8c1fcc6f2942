' Windows form that lets a user choose an ASCOM focuser driver, connect to it, and move it by
' holding in/out buttons or by going to a typed absolute position. The UI handlers only set shared
' fields: G_Distance, ModeGoto, Sens and G_positioninit. A background worker started by Connecter
' polls those fields and sends Move commands to the driver. A second background thread keeps
' marshalling CalcLabelPilote onto the UI thread to refresh labels, button states and window size.
' The driver ID and last travel direction persist in the current user's registry, and driver reads
' and commands go through wrappers that swallow exceptions and return fallback values.
#Region "Imports"
Imports ASCOM
Imports ASCOM.Utilities
Imports ASCOM.DriverAccess
Imports ASCOM.Interface
Imports System.IO.Ports
Imports System.Timers
Imports System.Threading
#End Region

Public Class FineFocus

#Region "Variables"
    Private DeviceID As String
    Private DeviceName As String
    Private trdFocus As System.Threading.Thread
    Private trdRefresh As System.Threading.Thread
    Private Focuser As ASCOM.DriverAccess.Focuser
    Private FocuserLinked As Boolean = False
    Private NbPas As Integer = 0
    Private G_Direction As String
    ''' <summary>
    ''' Signed requested move: +1 or -1 while a jog button is held, the full step difference for a
    ''' goto, and 0 when idle; its sign also decides which jog button stays enabled.
    ''' </summary>
    Private G_Distance As Integer
    Private m_RegKey As String = "HKEY_CURRENT_USER\Software\MiteZo\FineFocus"
    Private m_RegValDriver As String = "Driver"
    Private m_RegValPasAPas As String = "Pasapas"
    Private m_RegValSens As String = "LastSens"
    ''' <summary>
    ''' Last non-negative integer typed into PositionToGo; ButtGo_Click measures the goto distance
    ''' from it.
    ''' </summary>
    Private IntPositionToGo As Integer
    ''' <summary>
    ''' True from ButtGo_Click until the worker has finished the goto move; while set, jog, connect,
    ''' properties and Go buttons are disabled.
    ''' </summary>
    Private ModeGoto As Boolean = False
    ''' <summary>
    ''' Last travel direction: 1 out, -1 in, 0 never moved. It is saved to the registry so a
    ''' reversal after a restart still shows "Backlash".
    ''' </summary>
    Private Sens As Integer = 0
    ''' <summary>
    ''' Last position written to LabPosition; FocuserPosition also returns it when the driver read
    ''' fails.
    ''' </summary>
    Private IntPositionEnCours As Integer = 0

    Private labelpilote As String = "(Aucun Pilote)"
    Private CalcLabel As Boolean = False
    Private PasApas As Boolean = False
    ''' <summary>
    ''' Position captured when a jog button is pressed; the jog loop stops advancing once the
    ''' focuser is MaxIncrement steps away from it.
    ''' </summary>
    Private G_positioninit As Integer = 0
#End Region

#Region "----- Déclarations des fonctions DLL -----"
    Private Sub Sleep(ByVal dwMilliseconds As Integer)
        System.Threading.Thread.Sleep(dwMilliseconds)
    End Sub
#End Region

#Region "Processus lors du chargement de la fenetre "

    Private Sub FineFocus_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A single space is the default, so with nothing stored, DeviceID still passes the <> ""
        ' test below and a driver object is attempted.
        DeviceID = CStr(Microsoft.Win32.Registry.GetValue(m_RegKey, m_RegValDriver, " "))
        If DeviceID Is Nothing Then DeviceID = " "
        ' Writing the value back creates the key and value on first run.
        Microsoft.Win32.Registry.SetValue(m_RegKey, m_RegValDriver, DeviceID)

        Focuser = Nothing
        If DeviceID <> "" Then
            Try
                Focuser = New ASCOM.DriverAccess.Focuser(DeviceID)
            Catch ex As Exception
                ' An empty DeviceID makes CalcLabelPilote shrink the window to the chooser button
                ' alone.
                DeviceID = ""
                Focuser = Nothing
            End Try
        End If

        ' Restores the last direction so the first move of this session can still detect a
        ' reversal.
        Sens = CInt(Microsoft.Win32.Registry.GetValue(m_RegKey, m_RegValSens, "0"))
        Microsoft.Win32.Registry.SetValue(m_RegKey, m_RegValSens, Sens.ToString)

        CalcLabelPilote()
    End Sub

#End Region

#Region "Processus lors de la fermeture de la fenetre"
    Private Sub Fenetre_FormClosed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.FormClosed
        Try
            ' Threads are stopped before the driver is unlinked and disposed, so the worker does
            ' not keep calling a released driver.
            If Not trdFocus Is Nothing Then trdFocus.Abort(0)
            If Not trdRefresh Is Nothing Then trdRefresh.Abort(0)
            FocuserLink = False
            Focuser.Dispose()
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Rafraichir l'affichage (Thread)"
    Private Sub CalcLabelThread()
        Do
            Sleep(3)
            Me.Invoke(New MethodInvoker(AddressOf CalcLabelPilote)) ' only the window's thread touches its controls
        Loop
    End Sub

    ''' <summary>
    ''' Each call rereads Link, Absolute and Position from the driver and recomputes every control
    ''' state from them and the shared fields. Any exception abandons the rest of the refresh
    ''' silently.
    ''' </summary>
    Private Sub CalcLabelPilote()
        Try
            If DeviceID <> " " And labelpilote = "(Aucun Pilote)" Then labelpilote = DeviceID

            If FocuserLink Then
                labelpilote = DeviceID & " (connecté)"
                Connect.Text = "Déconnecter"
            Else
                labelpilote = DeviceID & " (déconnecté)"
                Connect.Text = "Connecter"
            End If
            ' Holding Out sets G_Distance to 1, which disables In, and the reverse holds for In;
            ' both are disabled during a goto or when unlinked.
            FocusIn.Enabled = (G_Distance <= 0) And Not ModeGoto And FocuserLink
            FocusOut.Enabled = (G_Distance >= 0) And Not ModeGoto And FocuserLink
            LabPilote.Text = labelpilote
            GroupFoc.Enabled = FocuserLink
            ' Goto controls exist only for absolute focusers, because relative ones have no
            ' position to aim at.
            GroupPosition.Enabled = (FocuserLink And FocuserAbsolute())
            GroupPosition.Visible = (FocuserLink And FocuserAbsolute())
            PositionToGo.Enabled = FocuserAbsolute()

            ' LabPosition is rewritten only when the position changes, so a "Backlash" message set
            ' by a button stays visible until the focuser actually moves.
            If IntPositionEnCours <> FocuserPosition() Then
                IntPositionEnCours = FocuserPosition()
                LabPosition.Text = IntPositionEnCours.ToString
            End If

            ASCOM.Enabled = (G_Distance = 0) And Not (FocuserLink)
            Properties.Enabled = (G_Distance = 0) And Not ModeGoto
            Connect.Enabled = (G_Distance = 0) And Not ModeGoto
            ButtGo.Enabled = (G_Distance = 0) And Not ModeGoto

            ' Si aucun pilote ASCOM enregistré
            If DeviceID = "" Then
                Properties.Visible = False
                Connect.Visible = False
                GroupFoc.Visible = False
                Me.Width = 120
                Me.Height = 70
                Exit Sub
            End If

            If Not FocuserLink Then
                Properties.Visible = True
                Connect.Visible = True
                GroupFoc.Visible = True
                Me.Width = 120
                Me.Height = 160
            Else
                Properties.Visible = True
                Connect.Visible = True
                GroupFoc.Visible = True
                ' 230 pixels wide for relative focusers; 430 leaves room for the goto group.
                If FocuserAbsolute() = False Then
                    Me.Width = 230
                Else
                    Me.Width = 430
                End If
                Me.Height = 160
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Connexion au pilote ASCOM"

    ''' <summary>
    ''' Stops both threads before unlinking, so neither touches the driver after Dispose.
    ''' </summary>
    Private Sub Deconnecter()
        If Not Focuser Is Nothing Then
            trdFocus.Abort()
            trdRefresh.Abort()
            FocuserLink = False
            Focuser.Dispose()
            Focuser = Nothing
        End If
        CalcLabelPilote()
    End Sub

    ''' <summary>
    ''' Builds a fresh driver object and links it. Then it starts the movement worker and the
    ''' refresh thread as background threads, so they do not keep the process alive after the form
    ''' closes.
    ''' </summary>
    Private Sub Connecter()
        Cursor.Current = Cursors.WaitCursor
        If Not Focuser Is Nothing Then Focuser.Dispose()
        Focuser = Nothing

        If DeviceID <> "" Then
            Try
                Focuser = New ASCOM.DriverAccess.Focuser(DeviceID)
                FocuserLink = True

                ' The getter rereads Link from the driver, and the setter swallows errors, so this
                ' catches a driver that refused to connect.
                If Not FocuserLink Then
                    MsgBox("Impossible de connecter le Focuser")
                    Exit Try
                End If
                trdFocus = New System.Threading.Thread(AddressOf MoveFocusThread)
                trdFocus.IsBackground = True
                trdRefresh = New System.Threading.Thread(AddressOf CalcLabelThread)
                trdRefresh.IsBackground = True
                trdFocus.Start()
                trdRefresh.Start()
            Catch ex As Exception
                MsgBox("Impossible de connecter le pilote ASCOM !")
            End Try
        End If

        Cursor.Current = Cursors.Arrow
        ' Seeds the goto box with the last known position.
        PositionToGo.Text = IntPositionEnCours
    End Sub

    ' Appui sur le bouton ASCOM
    Private Sub ASCOM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ASCOM.Click
        Dim Choix As Chooser = New Chooser() 'Il doit exister un objet chooser pour l'ASCOM - dont nous avons besoin pour la fenêtre qui s'affiche
        Dim Sauve As String

        Choix.DeviceType = "Focuser"
        Sauve = DeviceID
        DeviceID = Choix.Choose(DeviceID)
        ' Choose returns an empty string when the user cancels; the previous driver is then kept.
        If DeviceID = "" Then DeviceID = Sauve

        Try
            If Not Focuser Is Nothing Then Focuser.Dispose()
            Focuser = Nothing
            ' The new driver is created but not linked. The registry is updated only when
            ' construction succeeds.
            Focuser = New ASCOM.DriverAccess.Focuser(DeviceID)
            Microsoft.Win32.Registry.SetValue(m_RegKey, m_RegValDriver, DeviceID)
        Catch ex As Exception
            MsgBox("Impossible de trouver le pilote ASCOM")
        End Try
        CalcLabelPilote()
    End Sub

    ' Appui sur le bouton Connect
    Private Sub Connect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Connect.Click
        If FocuserLink Then Deconnecter() : Exit Sub
        Connecter()
    End Sub
#End Region

#Region "Déplacement du Focuser"

    ' Appui sur le bouton FocusOut
    Private Sub FocusOut_MouseDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles FocusOut.MouseDown
        ' Records the jog start and cancels any goto. A reversal from a known direction shows
        ' "Backlash" and saves the new direction. G_Distance is set only if idle; for example,
        ' with Sens=-1, pressing Out shows "Backlash", saves Sens=1 and sets G_Distance=1.
        NbPas = 0 : G_positioninit = FocuserPosition()
        ModeGoto = False
        If Sens <> 1 Then
            If Sens <> 0 Then LabPosition.Text = "Backlash"
            Sleep(10)
            Sens = 1 : Microsoft.Win32.Registry.SetValue(m_RegKey, m_RegValSens, Sens.ToString)
        End If

        If G_Distance = 0 Then G_Distance = 1
    End Sub
    Private Sub FocusOut_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles FocusOut.MouseUp
        ' Releasing the button clears G_Distance, which ends the worker's jog loop at its next
        ' check.
        G_Distance = 0
    End Sub

    ' Appui sur le bouton FocusIn
    Private Sub FocusIn_MouseDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles FocusIn.MouseDown
        ' Mirror of FocusOut_MouseDown with direction -1.
        NbPas = 0 : G_positioninit = FocuserPosition()
        ModeGoto = False
        If Sens <> -1 Then
            If Sens <> 0 Then LabPosition.Text = "Backlash"
            Sleep(10)
            Sens = -1 : Microsoft.Win32.Registry.SetValue(m_RegKey, m_RegValSens, Sens.ToString)
        End If

        If G_Distance = 0 Then G_Distance = -1

    End Sub
    Private Sub FocusIn_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles FocusIn.MouseUp
        G_Distance = 0
    End Sub

    ' Thread de Deplacement du focuser
    Private Sub MoveFocusThread()
        ' Endless worker loop driven by labels. FindCommande polls G_Distance every 10 ms. An
        ' absolute focuser jogs through CommandePasaPas or runs a single goto move, while a
        ' relative focuser gets Move(G_Distance) repeatedly while the value is nonzero.
        Dim ValeurDepl As Integer
        Dim Connecte As Boolean = True

FindCommande:
        Dim FinDeCourse As Boolean = False

        If G_Distance <> 0 Then
            If FocuserAbsolute Then

                If Not ModeGoto Then 'Focus Manuel / Pas a Pas
                    GoTo CommandePasaPas
                Else 'Goto
                    If Math.Abs(G_Distance) > FocuserMaxIncrement() Then
                        ' A goto is clamped to one MaxIncrement. For example, with MaxIncrement
                        ' 500 and G_Distance -1200, ValeurDepl = 500 * -1200 / 1200 = -500. Only
                        ' this one move is issued before G_Distance is cleared.
                        ValeurDepl = FocuserMaxIncrement() * G_Distance / Math.Abs(G_Distance)
                    Else
                        ValeurDepl = G_Distance
                    End If

                    FocuserMove(ValeurDepl + FocuserPosition())
                    G_Distance = 0
                    ' Waits for the motion to end before ModeGoto is cleared, which keeps the
                    ' buttons disabled during the move.
                    Do Until Not FocuserIsMoving : Sleep(10) : Loop

                    FinDeCourse = True
                    GoTo FinCommande
                End If

            Else
                FocuserMove(G_Distance)
            End If

        Else
            Sleep(10)
            If (Connecte <> FocuserLink) And Not (FocuserIsMoving()) And G_Distance = 0 Then Connecte = FocuserLink
            GoTo FindCommande
        End If

FinCommande:
        ' Only the goto branch sets FinDeCourse; relative moves go straight back to polling.
        If Not FinDeCourse Then GoTo FindCommande
        FinDeCourse = False
        ModeGoto = False

        GoTo FindCommande

CommandePasaPas:

SUITE:
        ' Each pass moves one step beyond the current position, then pauses 1 ms. For example,
        ' from a start of 1000 with MaxIncrement 100, stepping out stops at 1100 until the button
        ' is pressed again and resets G_positioninit.
        If Math.Abs(G_positioninit - FocuserPosition()) < FocuserMaxIncrement() And G_Distance <> 0 Then
            ValeurDepl = G_Distance

            FocuserMove(ValeurDepl + FocuserPosition)
            Sleep(1)

            GoTo SUITE
        End If

        GoTo FindCommande
    End Sub

    ' Appui sur le bouton Properties
    Private Sub Properties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Properties.Click
        FocuserSetupDialog()
    End Sub

    Private Sub ButtGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtGo.Click
        ' Example: target 5000 with the focuser at 5300 gives -300, so the direction is -1.
        Dim NewDistance As Integer = (IntPositionToGo - FocuserPosition())

        If NewDistance = 0 Then Exit Sub

        ' Dividing by the absolute value yields +1 or -1. A mismatch with Sens is a reversal, so
        ' "Backlash" is shown and the new direction is saved.
        If NewDistance / (Math.Abs(NewDistance)) <> Sens Then
            Sens = NewDistance / (Math.Abs(NewDistance))
            Microsoft.Win32.Registry.SetValue(m_RegKey, m_RegValSens, Sens.ToString)
            LabPosition.Text = "Backlash"
        End If

        ' ModeGoto is set before G_Distance because the worker checks G_Distance first and then
        ' reads ModeGoto to choose the goto branch.
        ModeGoto = True : G_Distance = NewDistance
    End Sub

    Private Sub PositionToGo_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PositionToGo.TextChanged
        Dim NewValue As Integer

        ' Text that is not an integer is ignored and keeps the previous target; a negative value
        ' is replaced by the previous target.
        If Integer.TryParse(PositionToGo.Text, NewValue) Then
            If NewValue >= 0 Then
                IntPositionToGo = NewValue
            Else
                PositionToGo.Text = IntPositionToGo.ToString
            End If
        End If
    End Sub

    Private Sub ButStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButStop.Click
        ' G_Distance is cleared first so the worker issues no further step after the halt.
        G_Distance = 0 : FocuserHalt()
    End Sub

#End Region

#Region "COMMANDES FOCUSER"

    Private Function FocuserSetupDialog() As Boolean
        Try
            Focuser.SetupDialog()
            FocuserSetupDialog = True
        Catch ex As Exception
            FocuserSetupDialog = False
        End Try
    End Function

#Region "Focuser.Link When True it connects to the driver Else it disconnects from the driver"
    ''' <summary>
    ''' Untyped property, so values pass as Object. Any error, including no driver object, reads as
    ''' disconnected. The setter ignores failures, which is why callers reread the getter
    ''' afterwards.
    ''' </summary>
    Private Property FocuserLink()
        Get
            Try
                FocuserLink = Focuser.Link
                FocuserLinked = FocuserLink
            Catch ex As Exception
                FocuserLink = False
                FocuserLinked = FocuserLink
            End Try
        End Get
        Set(ByVal value)
            Try
                Focuser.Link = CBool(value)
            Catch ex As Exception
            End Try
        End Set
    End Property
#End Region

#Region "Focuser.Absolute True if the focuser is capable of absolute position, Else False for a relative focuser"
    Private Function FocuserAbsolute() As Boolean
        Try
            FocuserAbsolute = Focuser.Absolute
        Catch ex As Exception
            ' On failure the UI treats the focuser as relative and hides the goto group.
            FocuserAbsolute = False
        End Try
    End Function
#End Region

#Region "Focuser.MaxIncrement Read Only"
    ' When absolute, maximum increment size allowed, related to Focuser.MaxStep or Focuser.StepSize.
    Private Function FocuserMaxIncrement() As Integer
        Try
            FocuserMaxIncrement = Focuser.MaxIncrement
        Catch ex As Exception
            ' A large fallback leaves the goto clamp and the jog limit effectively inactive when
            ' the driver cannot report its increment.
            FocuserMaxIncrement = 1000000
        End Try
    End Function
#End Region

#Region "Focuser.Halt()"
    ' Immediately stop any Focuser motion due to a previous Focuser.Move() method call.
    Private Function FocuserHalt() As Boolean
        Try
            Call Focuser.Halt()
            FocuserHalt = True
        Catch ex As Exception
            ' Returns False when the driver throws; the halt may not have happened.
            FocuserHalt = False
        End Try
    End Function
#End Region

#Region "Focuser.Move(ByVal value As Integer)"
    ' Moves the focuser by the specified amount or to the specified position depending on the value of Focuser.Absolute.
    Private Function FocuserMove(ByVal value As Integer) As Boolean
        Try
            ' An absolute driver takes a target position and a relative one takes a step count;
            ' the worker passes each what it expects.
            Call Focuser.Move(value)
            FocuserMove = True
        Catch ex As Exception
            FocuserMove = False
        End Try
    End Function
#End Region

#Region "Focuser.Position When Absolute is True, returns the focuser position, Else raises an exception"
    Private Function FocuserPosition() As Integer
        Try
            FocuserPosition = Focuser.Position
        Catch ex As Exception
            ' Returning the last shown value makes CalcLabelPilote see no change, and the jog
            ' distance then stays at zero.
            FocuserPosition = IntPositionEnCours
        End Try
    End Function

#End Region

#Region "Focuser.IsMoving True if the focuser is currently moving to a new position. False if the focuser is stationary. Read Only"
    Private Function FocuserIsMoving() As Boolean
        Try
            FocuserIsMoving = Focuser.IsMoving
        Catch ex As Exception
            ' A failed read counts as stopped, so the worker's wait loop after a goto can exit.
            FocuserIsMoving = False
        End Try
    End Function
#End Region

#End Region

End Class
