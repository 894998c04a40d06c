' Drives a two-axis stage controller over a serial port. Private builders turn axis numbers,
' amounts and speeds into command text, SGWrite sends each one as a line, and SGRead reads the
' line that comes back. The movement methods send their command, most of them follow it with "G",
' and they then block in Wait_Ready until the controller answers ready. ControllerType loads
' MaxAxis, the speed limits and Resol, and the builders check input against them. A builder
' returns "" for input it rejects, and SGWrite then sends nothing and returns False. SGOpen or
' ConnectTest must open the port first, because the send and receive methods never open it.
Imports System.IO.Ports


''' <summary>
''' LanbeBexClass SKシリーズ用制御クラス
''' </summary>
''' <remarks>
''' (使用方法)
''' SKシリーズの制御を行う場合、本クラスは必須になります.
''' </remarks>
Public Class LanbeBexClass

#Region "通信"
    '通信デバイス
    Public SK_SerialPort As New SerialPort
    ''' <summary>
    ''' Each member selects a set of limits in the ControllerType setter. Set_Model_controller maps
    ''' the controller's "MODEL:" reply, for example "FC-411" with a hyphen, onto these members.
    ''' </summary>
    Public Enum Controller_Type
        FC_911
        FC_611
        FC_511
        FC_411
        FC_111
    End Enum
    ''' <summary>
    ''' Backing field for ControllerType. Change it only through the property, because the setter
    ''' also reloads MaxAxis, MaxSpeed, MinSpeed and Resol.
    ''' </summary>
    Private Controller As Controller_Type
    ''' <summary>
    ''' Upper bound for axis numbers in the builders. Builders that accept axis 0 write it as "W".
    ''' An axis that is negative or above MaxAxis produces "", so nothing is sent.
    ''' </summary>
    Private MaxAxis As Integer
    ''' <summary>
    ''' Smallest amount the unit-based move builders accept. Unit 1 compares against Resol itself,
    ''' unit 2 against Resol / 1000 and unit 3 against Resol / 100000. With FC_111 (Resol 100), unit
    ''' 2 needs at least 0.1.
    ''' </summary>
    Private Resol As Double
    'Speeds
    Private MaxSpeed As Double
    ''' <summary>
    ''' The speed builders reject any speed outside MinSpeed..MaxSpeed, inclusive at both ends. With
    ''' FC_911, for example, 0.000001 through 6.0 pass and 6.01 fails.
    ''' </summary>
    Private MinSpeed As Double
    'Error procedure
    Private ErrMsg As String
    ''' <summary>
    ''' Filled just before each MessageBox call and read only by that call, so neither field carries
    ''' state between calls.
    ''' </summary>
    Private ErrTitle As String
    'Other properties
    Dim PosText As Label
    ''' <summary>
    ''' True gives Japanese text and False, the default, gives English. Only SGOpen, SGClose,
    ''' SGWrite and SGRead read this flag; the resolution and speed messages in the builders are
    ''' always in English.
    ''' </summary>
    Public Language As Boolean

    ''' <summary>
    ''' Sets COM1, 9600 baud, a CR LF terminator and a 5000 ms read timeout, then loads the FC_411
    ''' limits. The constructor does not open the port.
    ''' </summary>
    Public Sub New()
        SK_SerialPort.PortName = "COM1"
        SK_SerialPort.BaudRate = 9600
        SK_SerialPort.NewLine = vbCrLf
        SK_SerialPort.ReadTimeout = 5000
        ' RTS is raised here, and SGWrite refuses to send unless CTS is held. Every command
        ' therefore depends on both handshake lines.
        SK_SerialPort.RtsEnable = True
        ' Goes through the property rather than the field so that MaxAxis 2, speeds 0.00005 to 100
        ' and Resol 50 are loaded.
        Me.ControllerType = Controller_Type.FC_411
    End Sub
    ''' <summary>
    ''' Controllerパラメータを設定
    ''' </summary>
    ''' <value></value>
    ''' <remarks>
    ''' (使用方法)
    ''' 制御対象のSKシリーズの"型番"を表す数値を設定してください.
    ''' </remarks>
    Public Property ControllerType() As Controller_Type
        Get
            Return Controller
        End Get
        Set(ByVal Value As Controller_Type)
            ' A value that matches none of the five branches is still stored. MaxAxis, the speeds
            ' and Resol then keep the values from the previous type.
            Controller = Value
            ' Every branch sets MaxAxis to 2. For example, FC_611 gives Resol 5, which makes the
            ' unit 2 minimum 5 / 1000 = 0.005.
            If Controller = Controller_Type.FC_911 Then
                MaxAxis = 2
                MaxSpeed = 6.0
                MinSpeed = 0.000001
                Resol = 1.0
            ElseIf Controller = Controller_Type.FC_611 Then
                MaxAxis = 2
                MaxSpeed = 30.0
                MinSpeed = 0.000005
                Resol = 5.0
            ElseIf Controller = Controller_Type.FC_511 Then
                MaxAxis = 2
                MaxSpeed = 50.0
                MinSpeed = 0.00001
                Resol = 10.0
            ElseIf Controller = Controller_Type.FC_411 Then
                MaxAxis = 2
                MaxSpeed = 100.0
                MinSpeed = 0.00005
                Resol = 50.0
            ElseIf Controller = Controller_Type.FC_111 Then
                MaxAxis = 2
                MaxSpeed = 100.0
                MinSpeed = 0.0001
                Resol = 100.0
            End If
        End Set
    End Property
    ''' <summary>
    ''' 通信デバイス1のPort番号を設定
    ''' </summary>
    ''' <value>PORT番号(String:COM1〜COM99)</value>
    ''' <remarks>
    ''' (使用方法)
    ''' 制御対象のSKシリーズが接続されているPORT番号を設定してください.
    '''</remarks>
    Public Property PortName() As String
        Get
            Return SK_SerialPort.PortName
        End Get
        Set(ByVal Value As String)
            ' SerialPort rejects a new name while the port is open, and that exception reaches the
            ' caller. Call SGClose before renaming.
            SK_SerialPort.PortName = Value
        End Set
    End Property
    ''' <summary>
    ''' 通信デバイス1のBaudRate(通信速度)を設定
    ''' </summary>
    ''' <value>通信速度値(数値:2400,4800,9600,14400)</value>
    ''' <remarks>
    ''' (使用方法)
    ''' 制御対象のSKシリーズが接続されている通信速度を設定してください.
    ''' </remarks>
    Public Property Baudrate() As Integer
        Get
            Return SK_SerialPort.BaudRate
        End Get
        Set(ByVal Value As Integer)
            SK_SerialPort.BaudRate = Value
        End Set
    End Property
    ''' <summary>
    ''' 通信デバイス1の終端文字を設定
    ''' </summary>
    ''' <value>終端文字(vbCrLf(13,10) 
    '''                 vbLf(10)
    '''                 vbCr(13))</value>
    ''' <remarks>
    ''' (使用方法)
    ''' 定型的な終端文字(vbCrLf,vbLf,vbCr)を設定してください.
    ''' </remarks>
    Public Property Delimiter() As String
        Get
            Return SK_SerialPort.NewLine
        End Get
        Set(ByVal Value As String)
            ' SGWrite's WriteLine and SGRead's ReadLine both use this value. It must match the
            ' controller's terminator in both directions, or reads will wait until the timeout.
            SK_SerialPort.NewLine = Value
        End Set
    End Property
    ''' <summary>
    ''' 通信デバイス1のタイムアウト値を設定
    ''' </summary>
    ''' <value>タイムアウト値(数値:ミリ秒単位)</value>
    ''' <remarks>
    ''' (使用方法)
    ''' 通信パラメータ及びSKシリーズの設定条件に応じた値を設定してください.
    ''' </remarks>
    Public Property Timeout() As Integer
        Get
            Return SK_SerialPort.ReadTimeout
        End Get
        Set(ByVal Value As Integer)
            ' SGRead's ReadLine uses this limit, and so does ConnectTest's polling deadline.
            ' Wait_Ready reads twice per poll, so a single poll can block for up to twice this
            ' value.
            SK_SerialPort.ReadTimeout = Value
        End Set
    End Property
    ''' <summary>
    ''' Portが使用可能であれはPort名を取得する
    ''' </summary>
    ''' <returns>使用可能なPortのNameの配列(String())</returns>
    ''' <remarks>
    ''' (使用方法)
    ''' GUIのComboBox等に設定する場合、以下のプログラムを実行してください.
    ''' For Each ss As String In LanbeBexClass.GetPortNames()
    '''     ComboBox1.Items.Add(ss)
    ''' Next
    ''' </remarks>
    Public Function GetPortNames() As String()
        ' Calls SerialPort's shared GetPortNames, so the instance's own port settings are neither
        ' read nor changed.
        Return SerialPort.GetPortNames()
    End Function
    ''' <summary>
    ''' 通信テストを行う
    ''' </summary>
    ''' <returns>接続テスト結果(Boolean:テスト通信の結果True/False)</returns>
    ''' <remarks>
    ''' (使用方法)
    ''' プログラムの開始時、デバイスとの疎通を確認する場合、本関数を実行してください.
    ''' デバイスが未接続等の場合、False戻り値を返します.
    ''' </remarks>
    Public Function ConnectTest() As Boolean
        ' Opens the port, clears stale input and sends "MODE?". It then waits for a reply and
        ' accepts REMOTE, or switches LOCAL or TEACH to REMOTE. Every other outcome returns False.
        Dim retb As Boolean
        Try
            '通信ポート未オープン時、オープン.
            retb = Me.SGOpen
            If retb = False Then
                ConnectTest = False
                Exit Function
            End If

            '"MODE?"コマンド実行によりMODE確認.
            SK_SerialPort.DiscardInBuffer()
            ' The input buffer was emptied just before this send, so the first line that arrives
            ' is taken as the reply to "MODE?".
            retb = Me.SGWrite(Me.Get_Mode)
            If retb = False Then
                ConnectTest = False
                Exit Function
            End If

            ' Waits up to ReadTimeout for the reply; the test fails if none has arrived by then.
            Dim Limit As Date = Now.AddMilliseconds(SK_SerialPort.ReadTimeout)
            ' Polling BytesToRead before calling SGRead lets a silent device make the test return
            ' False without the error dialog that a ReadLine timeout would show. A partial line
            ' without a terminator still waits in SGRead.
            Do While SK_SerialPort.BytesToRead = 0 AndAlso Now < Limit
                System.Threading.Thread.Sleep(10)
            Loop
            If SK_SerialPort.BytesToRead = 0 Then
                ConnectTest = False
                Exit Function
            End If

            'SKシリーズの現在MODE取得
            Dim S As String = String.Empty
            ' ReadLine removes the terminator, so S holds only the mode word if the device sends
            ' nothing else.
            retb = Me.SGRead(S)
            If retb = False Then
                ConnectTest = False
                Exit Function
            End If

            ' The reply is upper-cased first, so "remote" also matches. A reply with extra spaces
            ' or text falls to Case Else. For "LOCAL" or "TEACH", "MODE:REMOTE" is sent and True
            ' is returned; no reply to that command is read here.
            Select Case S.ToUpper()
                Case "LOCAL", "TEACH"
                    retb = Me.SGWrite(Me.Remote_Mode())
                    ConnectTest = True
                Case "REMOTE"
                    ConnectTest = True
                Case Else
                    ConnectTest = False
            End Select

        Catch ex As Exception
            ' SGOpen, SGWrite and SGRead already report their own errors with a MessageBox. This
            ' catch turns any other exception into False without a message.
            ConnectTest = False
        End Try
    End Function
    ''' <summary>
    ''' ポートをクローズする
    ''' </summary>
    ''' <returns>ポートをクローズする</returns>
    ''' <remarks></remarks>
    Public Function PortClose() As Boolean
        ' Thin wrapper over SGClose, which returns True whether or not the port was open.
        Dim retb As Boolean
        retb = Me.SGClose
        Return retb
    End Function
    ''' <summary>
    ''' STATUS確認を行い,停止するまで待つ
    ''' </summary>
    ''' <param name="Axis">STATUS確認を行う軸</param>
    Public Function Wait_Ready(ByVal Axis As Integer) As Boolean
        'Check "Q:" command
        Dim S As String
        ' Each poll sends "Q:" and reads the reply. If a label is set, it shows this axis's
        ' coordinate. The poll then sends a separate "!:" query through Get_Stage_Status, and the
        ' method returns True only when that reply, upper-cased, is "R". The loop has no count or
        ' time limit of its own. It ends on "R", on a failed send or read (which includes a read
        ' that times out), or on an exception.
        Dim Strstatus As String

        Try
            Do
                ' DoEvents lets event handlers run during the wait, including handlers that call
                ' this class again. Their commands share the port and can fall between this loop's
                ' query and its read.
                Application.DoEvents()  'UIのフリーズを回避
                'Check Q:
                If Me.SGWrite(Me._StatusQ) = False Then
                    Wait_Ready = False
                    Exit Function
                End If

                S = Nothing
                If Me.SGRead(S) = False Then
                    Wait_Ready = False
                    Exit Function
                End If

                'Get Coordinate value
                If S <> "" Then
                    ' The reply is parsed only when CurPosLabel has been set. Get_Coordinate_Value
                    ' throws on a reply that is too short or has no comma in its window, and the
                    ' Catch below turns that into False.
                    If IsNothing(PosText) = False Then
                        PosText.Text = Me.Get_Coordinate_Value(S, Axis)
                    End If
                    '座標以降のステータスフラグを確認
                    Strstatus = Me.Get_Stage_Status
                    ' The status comes from a fresh "!:" exchange, not from the "Q:" reply just
                    ' read. A reply that is empty or anything other than "R" starts another poll.
                    Select Case Strstatus.ToUpper
                        'Ready Sattus
                        Case "R"
                            Wait_Ready = True
                            Exit Function
                    End Select
                End If
            Loop
        Catch ex As Exception
            ' Exceptions from parsing or from the label update end the wait with False and show no
            ' message.
            Wait_Ready = False
        End Try
    End Function
    ''' <summary>
    ''' (座標取得用ラベル)
    ''' </summary>
    ''' <value>ラベル(Object)</value>
    ''' <remarks>
    ''' (使用方法)
    ''' PosText = FormMain.LabelPosの様に位置線変更用ラベルを設定してください.
    ''' </remarks>
    Public Property CurPosLabel() As Label
        Get
            Return PosText
        End Get
        Set(ByVal Value As Label)
            ' Wait_Ready writes this label's Text from whatever thread calls it. WinForms controls
            ' must be touched only on their UI thread, so call the waiting methods from that
            ' thread. Setting Nothing turns the updates off.
            PosText = Value
        End Set
    End Property
    ''' <summary>
    ''' 座標取得(Pulse)
    ''' </summary>
    ''' <param name="Axis">座標取得する軸</param>
    ''' <returns>座標値</returns>
    ''' <remarks></remarks>
    Public Function GetPosition(ByVal Axis As Integer) As Integer
        'Check Ready
        Dim retb As Boolean
        ' Waits for ready, which runs its own "Q:" polls, then sends one more "Q:" and parses this
        ' axis's coordinate. Any failed step returns 0, which looks the same as a real position of
        ' 0.
        retb = Me.Wait_Ready(Axis)
        If retb = False Then
            GetPosition = 0
            Exit Function
        End If
        'Get Coordinate value
        retb = Me.SGWrite(Me._StatusQ) 'Q:
        If retb = False Then
            GetPosition = 0
            Exit Function
        End If
        Dim S As String = Nothing
        retb = Me.SGRead(S)
        If retb = False Then
            GetPosition = 0
            Exit Function
        End If
        ' Nothing here catches exceptions. A reply too short for the substring, or coordinate text
        ' that is not a single integer, throws to the caller. For axis 0 the text is the first 19
        ' characters with spaces removed, and Parse accepts it only if what remains is one
        ' integer.
        GetPosition = Integer.Parse(Me.Get_Coordinate_Value(S, Axis))
    End Function

#Region "移動(単一値)"
    ''' <summary>
    ''' 原点復帰を行う
    ''' </summary>
    ''' <param name="Axis">原点復帰を行う軸</param>
    ''' <returns>処理の結果(Boolean:実行結果)</returns>
    ''' <remarks>
    ''' (使用方法)
    ''' 原点復帰を行う軸及び制御対象のシリーズを設定し,関数を実行してください.
    ''' <para>
    '''  実行結果は、関数の戻り値及び、制御対象の座標値(Qs.PosTextのText)で確認してください.
    ''' </para>
    ''' </remarks>
    Public Function ReturnOrigin(ByVal Axis As Integer) As Boolean
        'Check Ready
        Dim retb As Boolean
        ' Waits for ready, sends the origin command, then waits again. Axis 0 sends "H:W". An axis
        ' above MaxAxis builds "", so SGWrite returns False without any message of its own.
        retb = Me.Wait_Ready(Axis)
        If retb = False Then
            Return False
        End If
        'Write command
        retb = Me.SGWrite(Me._ReturnOrigin(Axis))
        If retb = False Then
            Return False
        End If
        'Check Ready
        retb = Me.Wait_Ready(Axis)
        If retb = False Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' 相対移動量を設定し,移動を行う
    ''' </summary>
    ''' <param name="Axis">相対移動量を設定する軸</param>
    ''' <param name="Vdata">相対移動量(Pulse)</param>
    ''' <returns>処理の結果(Boolean:実行結果)</returns>
    ''' <remarks>
    ''' (使用方法)
    ''' 相対移動量を設定する軸とその移動量(Pulse)を設定し,関数を実行してください.
    ''' <para>
    '''  実行結果は、関数の戻り値及び、制御対象の座標値(Qs.PosTextのText)で確認してください.
    ''' </para>
    ''' </remarks>
    Public Function MoveRelativity(ByVal Axis As Integer, ByVal Vdata As Integer) As Boolean
        'Write command
        Dim retb As Boolean
        ' Unlike ReturnOrigin, this method does not wait for ready first, so the command goes out
        ' even while the stage is moving. For example, axis 2 with Vdata -1500 sends "M:2-P1500"
        ' and then "G". Axis 0 builds "" and returns False; both axes go through MoveRelativityW.
        retb = Me.SGWrite(Me._MoveRelativity(Axis, Vdata))
        If retb = False Then
            Return False
        End If
        'Go
        retb = Me.SGWrite(Me._Go)
        If retb = False Then
            Return False
        End If
        'Check Ready
        retb = Me.Wait_Ready(Axis)
        If retb = False Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' 相対移動量を設定し,移動を行う(2軸)
    ''' </summary>
    ''' <param name="Axis">相対移動量を設定する軸</param>
    ''' <param name="Vdata1">相対移動量(Pulse)</param>
    ''' <param name="Vdata2">相対移動量(Pulse)</param>
    ''' <returns>処理の結果(Boolean:実行結果)</returns>
    ''' <remarks>
    ''' (使用方法)
    ''' 相対移動量を設定する軸とその移動量(Pulse)を設定し,関数を実行してください.
    ''' <para>
    '''  実行結果は、関数の戻り値及び、制御対象の座標値(Qs.PosTextのText)で確認してください.
    ''' </para>
    ''' </remarks>
    Public Function MoveRelativityW(ByVal Axis As Integer, ByVal Vdata1 As Integer, ByVal Vdata2 As Integer) As Boolean
        'Write command
        Dim retb As Boolean
        ' Only axis 0 builds a command. For example, (0, 100, -200) sends "M:W+P100-P200" and then
        ' "G". The final Wait_Ready(0) makes any label show the first 19 characters of each "Q:"
        ' reply.
        retb = Me.SGWrite(Me._MoveRelativityW(Axis, Vdata1, Vdata2))
        If retb = False Then
            Return False
        End If
        'Go
        retb = Me.SGWrite(Me._Go)
        If retb = False Then
            Return False
        End If
        'Check Ready
        retb = Me.Wait_Ready(Axis)
        If retb = False Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' 相対移動量を設定し,移動を行う(MM単位)
    ''' </summary>
    ''' <param name="Unit">単位を設定</param>
    ''' <param name="Axis">相対移動量を設定する軸</param>
    ''' <param name="Vdata1">相対移動量(Pulse)</param>
    ''' <returns>処理の結果(Boolean:実行結果)</returns>
    ''' <remarks>
    ''' (使用方法)
    ''' 相対移動量を設定する軸とその移動量(Pulse)を設定し,関数を実行してください.
    ''' <para>
    '''  実行結果は、関数の戻り値及び、制御対象の座標値(Qs.PosTextのText)で確認してください.
    ''' </para>
    ''' </remarks>
    Public Function MoveRelativityByUnit(ByVal Unit As Integer, ByVal Axis As Integer, ByVal Vdata1 As Double) As Boolean
        'Write command
        Dim retb As Boolean
        ' Sends the unit-based relative move and then "G". For example, with FC_411, unit 2, axis
        ' 1 and 0.25 (which is at least 0.05), the text is "M:1+U0.25". An amount below the
        ' minimum shows the resolution dialog. A unit outside 1 to 4 returns False with no
        ' message.
        retb = Me.SGWrite(Me._MoveRelativityByUnit(Unit, Axis, Vdata1))
        If retb = False Then
            Return False
        End If
        'Go
        retb = Me.SGWrite(Me._Go)
        If retb = False Then
            Return False
        End If
        'Check Ready
        retb = Me.Wait_Ready(Axis)
        If retb = False Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' 絶対移動量を設定し,移動を行う
    ''' </summary>
    ''' <param name="Axis">絶対移動量を設定する軸</param>
    ''' <param name="Vdata">絶対移動量(Pulse)</param>
    ''' <returns>処理の結果(Boolean:実行結果)</returns>
    ''' <remarks>
    ''' (使用方法)
    ''' 絶対移動量を設定する軸とその移動量(Pulse)を設定し,関数を実行してください.
    ''' <para>
    '''  実行結果は、関数の戻り値及び、制御対象の座標値(Qs.PosTextのText)で確認してください.
    ''' </para>
    ''' </remarks>
    Public Function MoveAbsolutely(ByVal Axis As Integer, ByVal Vdata As Integer) As Boolean
        Dim retb As Boolean
        'Write command
        retb = Me.SGWrite(Me._MoveAbsolutely(Axis, Vdata))
        If retb = False Then
            Return False
        End If
        'Go
        retb = Me.SGWrite(Me._Go)
        If retb = False Then
            Return False
        End If
        'Check Ready
        retb = Me.Wait_Ready(Axis)
        If retb = False Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' 絶対移動量を設定し,移動を行う(2軸)
    ''' </summary>
    ''' <param name="Axis">絶対移動量を設定する軸</param>
    ''' <param name="Vdata1">絶対移動量(Pulse)</param>
    ''' <param name="Vdata2">絶対移動量(Pulse)</param>
    ''' <returns>処理の結果(Boolean:実行結果)</returns>
    ''' <remarks>
    ''' (使用方法)
    ''' 絶対移動量を設定する軸とその移動量(Pulse)を設定し,関数を実行してください.
    ''' <para>
    '''  実行結果は、関数の戻り値及び、制御対象の座標値(Qs.PosTextのText)で確認してください.
    ''' </para>
    ''' </remarks>
    Public Function MoveAbsolutelyW(ByVal Axis As Integer, ByVal Vdata1 As Integer, ByVal Vdata2 As Integer) As Boolean
        Dim retb As Boolean
        'Write command
        retb = Me.SGWrite(Me._MoveAbsolutelyW(Axis, Vdata1, Vdata2))
        If retb = False Then
            Return False
        End If
        'Go
        retb = Me.SGWrite(Me._Go)
        If retb = False Then
            Return False
        End If
        'Check Ready
        retb = Me.Wait_Ready(Axis)
        If retb = False Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' 絶対移動量を設定し,移動を行う
    ''' </summary>
    ''' <param name="Unit">単位を設定</param>
    ''' <param name="Axis">絶対移動量を設定する軸</param>
    ''' <param name="Vdata1">絶対移動量(Pulse)</param>
    ''' <returns>処理の結果(Boolean:実行結果)</returns>
    ''' <remarks>
    ''' (使用方法)
    ''' 絶対移動量を設定する軸とその移動量(Pulse)を設定し,関数を実行してください.
    ''' <para>
    '''  実行結果は、関数の戻り値及び、制御対象の座標値(Qs.PosTextのText)で確認してください.
    ''' </para>
    ''' </remarks>
    Public Function MoveAbsolutelyByUnit(ByVal Unit As Integer, ByVal Axis As Integer, ByVal Vdata1 As Integer) As Boolean
        Dim retb As Boolean
        'Write command
        retb = Me.SGWrite(Me._MoveAbsolutelyByUnit(Unit, Axis, Vdata1))
        If retb = False Then
            Return False
        End If
        'Go
        retb = Me.SGWrite(Me._Go)
        If retb = False Then
            Return False
        End If
        'Check Ready
        retb = Me.Wait_Ready(Axis)
        If retb = False Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' 座標を(0,0,0)に設定する
    ''' </summary>
    ''' <param name="Axis">座標をリセットする軸</param>
    ''' <returns>処理の結果(Boolean:実行結果)</returns>
    ''' <remarks>
    ''' (使用方法)
    ''' 座標を(0,0,0)に設定する軸を設定し,関数を実行してください.
    ''' <para>
    '''  実行結果は、関数の戻り値及び、制御対象の座標値(Qs.PosTextのText)で確認してください.
    ''' </para>
    ''' </remarks>
    Public Function ResetPosition(ByVal Axis As Integer) As Boolean
        Dim retb As Boolean
        Dim S As String
        'Check Ready
        retb = Me.Wait_Ready(Axis)
        If retb = False Then
            Return False
        End If
        'Preset Origin
        retb = Me.SGWrite(Me._ReturnLogicalOrigin(Axis))
        If retb = False Then
            Return False
        End If

        S = Nothing
        retb = Me.SGRead(S)
        If retb = False Then
            Return False
        End If
        ' The match is case-sensitive and may fall anywhere in the line, so "OK" embedded in
        ' longer text passes and "ok" fails. A reply without it returns False and shows no
        ' message.
        If Not S.IndexOf("OK") >= 0 Then
            Return False
        End If
        'Check Ready
        retb = Me.Wait_Ready(Axis)
        If retb = False Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' 現在の座標位置から,論理原点(0,0)に移動する
    ''' </summary>
    ''' <param name="Axis">原点復帰を行う軸</param>
    ''' <param name="cPos">初期座標をPosition</param>
    ''' <returns>処理の結果(Boolean:実行結果)</returns>
    ''' <remarks>
    ''' (使用方法)
    ''' 論理原点復帰を実行する軸を指定し,関数を実行してください.
    ''' </remarks>
    Public Function ReturnLogicalOrigin(ByVal Axis As Integer, Optional ByVal cPos As Integer = 0) As Boolean
        Dim retb As Boolean
        'Check Ready
        retb = Me.Wait_Ready(Axis)
        If retb = False Then
            Return False
        End If

        'Move Origin      
        retb = Me.SGWrite(Me._MoveRelativity(Axis, cPos * -1))
        If retb = False Then
            Return False
        End If
        'Go
        retb = Me.SGWrite(Me._Go)
        If retb = False Then
            Return False
        End If
        'Check Ready
        retb = Me.Wait_Ready(Axis)
        If retb = False Then
            Return False
        End If
        Return True
    End Function
#Region "駆動停止"
    ''' <summary>
    ''' 駆動停止
    ''' </summary>
    ''' <param name="Axis">駆動停止を行う軸</param>
    ''' <returns>成否のBooleanを返す</returns>
    ''' <remarks></remarks>
    Public Function StopStage(ByVal Axis As Integer) As Boolean
        Dim retb As Boolean
        'Write command
        retb = Me.SGWrite(Me._StopStage(Axis))
        If retb = False Then
            Return False
        End If
        Return True
    End Function
#End Region
#Region "緊急停止"
    ''' <summary>
    ''' 緊急停止
    ''' </summary>
    ''' <returns>成否のBooleanを返す</returns>
    ''' <remarks></remarks>
    Public Function StopStageEmergency() As Boolean
        Dim retb As Boolean
        'Write command
        retb = Me.SGWrite(Me._StopStageEmergency())
        If retb = False Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' 緊急停止後のリセット.
    ''' </summary>
    ''' <returns>成否のBooleanを返す</returns>
    ''' <remarks></remarks>
    Public Function RemoveEmergency() As Boolean
        Dim retb As Boolean
        'Write command
        retb = Me.SGWrite(Me._RemoveEmergency())
        If retb = False Then
            Return False
        End If
        Return True
    End Function
#End Region
#End Region
#End Region

#Region "通信処理"
    ''' <summary>
    ''' 通信デバイス1のOpen処理を行う
    ''' </summary>
    ''' <returns>Open処理の結果(Boolean:Open処理の成否)</returns>
    ''' <remarks>
    ''' (使用方法)
    ''' 通信を行う前にOpen処理が必要になります.
    ''' </remarks>
    Public Function SGOpen() As Boolean
        ' Calls Open only when the port is closed, so repeated calls leave an open port as it is.
        ' Any exception from Open, such as a port in use or a bad name, shows the dialog and
        ' returns False.
        Try
            'Open Port If Port isn't opened
            If SK_SerialPort.IsOpen = False Then
                SK_SerialPort.Open()
            End If
            Return True
        Catch ex As Exception
            If Language Then
                ErrMsg = "デバイスOPEN時にエラーが発生しました。"
                ErrTitle = "通信エラー"
            Else
                ErrMsg = "Error occurred at the time of the device open."
                ErrTitle = "Communication Error"
            End If
            MessageBox.Show(ErrMsg, ErrTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' 通信デバイス1のClose処理を行う
    ''' </summary>
    ''' <returns>Close処理の結果(Boolean:Close処理の成否)</returns>
    ''' <remarks>
    ''' (使用方法)
    ''' 通信が終了した際に、Close処理を実行してください.
    ''' </remarks>
    Public Function SGClose() As Boolean
        ' Closes only an open port, so closing twice still returns True.
        Try
            'Close Port If Port is opened
            If SK_SerialPort.IsOpen = True Then
                SK_SerialPort.Close()
            End If
            Return True
        Catch ex As Exception
            If Language Then
                ErrMsg = "デバイスCLOSE時にエラーが発生しました。"
                ErrTitle = "通信エラー"
            Else
                ErrMsg = "Error occurred at the time of the device close."
                ErrTitle = "Communication Error"
            End If
            MessageBox.Show(ErrMsg, ErrTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' SKシリーズへの送信処理を行う
    ''' </summary>
    ''' <param name="Wcmd">送信するコマンド(String)</param>
    ''' <returns>送信処理の結果(Boolean:処理の成否)</returns>
    ''' <remarks>
    ''' (使用方法)
    ''' SKシリーズへ送信するコマンドを設定し,関数を実行してください.
    ''' 本関数の内部で,終端文字の処理を行いますので,終端文字を付加する必要はありません.
    ''' </remarks>
    Public Function SGWrite(ByVal Wcmd As String) As Boolean
        ' CTS is checked before anything else. If the device does not hold CTS, the dialog appears
        ' even for an empty command. A closed port makes CtsHolding throw, which the Catch reports
        ' the same way.
        Try
            'Check CTS not ready 
            If SK_SerialPort.CtsHolding = False Then
                'Error Message
                If Language Then
                    ErrMsg = "送信時にエラーが発生しました。"
                    ErrTitle = "通信エラー"
                Else
                    ErrMsg = "Error occurred at the time of the transmission."
                    ErrTitle = "Communication Error"
                End If
                MessageBox.Show(ErrMsg, ErrTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            'Write command
            If Wcmd = String.Empty Then
                ' Builders return "" for rejected input, so those cases end here as False with
                ' nothing sent and no dialog. Visual Basic's = also treats Nothing as equal to
                ' String.Empty.
                Return False
            End If
            ' WriteLine appends Delimiter, so callers pass bare commands. By default "G" goes out
            ' as "G" followed by CR LF.
            SK_SerialPort.WriteLine(Wcmd)
            SGWrite = True
        Catch ex As Exception
            'An Error has occured.
            If Language Then
                ErrMsg = "送信時にエラーが発生しました。"
                ErrTitle = "通信エラー"
            Else
                ErrMsg = "Error occurred at the time of the transmission."
                ErrTitle = "Communication Error"
            End If
            MessageBox.Show(ErrMsg, ErrTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' SKシリーズからの受信処理を行う
    ''' </summary>
    ''' <param name="Rcmd">受信データ(ByRef String)</param>
    ''' <returns>受信処理の結果(Boolean:処理の成否)</returns>
    ''' <remarks>
    ''' (使用方法)
    ''' SKシリーズから受信する場合,本関数を実行してください.<para>
    ''' 尚,Rcmdは処理後,受信データが格納されているので,変数から取り出してください.</para>
    ''' </remarks>
    Public Function SGRead(ByRef Rcmd As String) As Boolean
        Try
            ' Blocks until the Delimiter arrives or ReadTimeout passes, and returns the line
            ' without its terminator. On failure Rcmd keeps the value it had, and a timeout shows
            ' the reception dialog each time it happens.
            Rcmd = SK_SerialPort.ReadLine()
            Return True
        Catch ex As Exception
            'An Error has occured.
            If Language Then
                ErrMsg = "受信時にエラーが発生しました。"
                ErrTitle = "通信エラー"
            Else
                ErrMsg = "Error occurred at the time of the reception."
                ErrTitle = "Communication Error"
            End If
            MessageBox.Show(ErrMsg, ErrTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function
#End Region

#Region "送信テキスト作成(共通)"
    ''' <summary>
    ''' Zero counts as positive. The builders write this sign separately and send the magnitude
    ''' through Math.Abs.
    ''' </summary>
    Private Function GetAxisDir(ByVal Value As Integer) As String
        If Value < 0 Then
            GetAxisDir = "-"
        Else
            GetAxisDir = "+"
        End If
    End Function
    ''' <summary>
    ''' 回転の正負
    ''' </summary>
    ''' <param name="Value">CW Or CCW</param>
    ''' <returns></returns>
    Private Function GetAxisDir(ByVal Value As Double) As String
        ' Double overload for the unit-based builders. -0.0 gives "+" because it is not less than
        ' zero.
        If Value < 0 Then
            GetAxisDir = "-"
        Else
            GetAxisDir = "+"
        End If
    End Function
    ''' <summary>
    ''' Jog direction: True gives "+" and False gives "-".
    ''' </summary>
    Private Function GetAxisDir2(ByVal Value As Boolean) As String
        If Value = False Then
            GetAxisDir2 = "-"
        Else
            GetAxisDir2 = "+"
        End If
    End Function
    ''' <summary>
    ''' The results of the send and the read are not checked. When the read fails, S stays
    ''' String.Empty, and Wait_Ready treats that as not ready.
    ''' </summary>
    Private Function inGet_Stage_Status() As String
        Dim S As String = String.Empty
        Me.SGWrite(Me._Status2)
        Me.SGRead(S)
        inGet_Stage_Status = S
    End Function
    ''' <summary>
    ''' No branch assigns a value for counts other than 1 and 2, so those return Integer's default,
    ''' 0.
    ''' </summary>
    Private Function Get_Qlen(ByVal AxesNum As Integer) As Integer
        Select Case AxesNum
            Case 2
                Get_Qlen = 27
            Case 1
                Get_Qlen = 16
            Case Else
        End Select
    End Function
#End Region
#Region "送信テキストの作成(setコマンド)"
#Region "原点復帰"
    ''' <summary>
    ''' For example, 0 gives "H:W", 2 gives "H:2", and 3 or -1 gives "".
    ''' </summary>
    Private Function _ReturnOrigin(ByVal Axis As Integer) As String
        If Axis = 0 Then
            _ReturnOrigin = "H:W"
        ElseIf Axis >= 1 AndAlso Axis <= MaxAxis Then
            _ReturnOrigin = "H:" & Axis.ToString
        Else
            _ReturnOrigin = ""
        End If
    End Function
#End Region
#Region "相対移動量"
    ''' <summary>
    ''' Both branches produce the same text for axis 1, for example "M:1+P250". Math.Abs throws
    ''' OverflowException for Integer.MinValue, and nothing here catches it.
    ''' </summary>
    Private Function _MoveRelativity(ByVal Axis As Integer, ByVal Value1 As Integer) As String
        If Axis = 1 Then
            _MoveRelativity = "M:1" & GetAxisDir(Value1) & "P" & Math.Abs(Value1).ToString
        ElseIf Axis >= 1 AndAlso Axis <= MaxAxis Then
            _MoveRelativity = "M:" & Axis.ToString & GetAxisDir(Value1) & "P" & Math.Abs(Value1).ToString
        Else
            _MoveRelativity = ""

        End If
    End Function

    ''' <summary>
    ''' Both amounts carry their own sign and "P". For example, (0, 5, 0) gives "M:W+P5+P0". Any
    ''' nonzero axis gives "".
    ''' </summary>
    Private Function _MoveRelativityW(ByVal Axis As Integer, ByVal Value1 As Integer, ByVal Value2 As Integer) As String
        If Axis = 0 Then
            _MoveRelativityW = "M:W" & GetAxisDir(Value1) & "P" & Math.Abs(Value1).ToString & GetAxisDir(Value2) & "P" & Math.Abs(Value2).ToString
        Else
            _MoveRelativityW = ""
        End If
    End Function
    ''' <summary>
    ''' Units 1 to 4 select the letters N, U, M and D, and any other unit gives "". The format
    ''' "0.##########" uses InvariantCulture, so the separator is always a dot, there are at most
    ''' ten decimals and trailing zeros are dropped. For example, 62.5 on axis 1, unit 1, with
    ''' FC_411 gives "M:1+N62.5", and 2.0 is written as "2".
    ''' </summary>
    Private Function _MoveRelativityByUnit(ByVal Unit As Integer, ByVal Axis As Integer, ByVal Value1 As Double) As String
        If Unit = 1 Then
            ' The check compares the amount's size; only unit 4 has no check. Minimums for FC_411
            ' (Resol 50) are 50 for unit 1, 0.05 for unit 2 and 0.0005 for unit 3.
            If Math.Abs(Value1) < Me.Resol Then
                MessageBox.Show(" Value should be equal or bigger than resolution of controller", "Resolution Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                _MoveRelativityByUnit = ""
                Exit Function
            End If
            If Axis = 1 Then
                _MoveRelativityByUnit = "M:1" & GetAxisDir(Value1) & "N" & Math.Abs(Value1).ToString("0.##########", System.Globalization.CultureInfo.InvariantCulture)
            ElseIf Axis >= 1 AndAlso Axis <= MaxAxis Then
                _MoveRelativityByUnit = "M:" & Axis.ToString & GetAxisDir(Value1) & "N" & Math.Abs(Value1).ToString("0.##########", System.Globalization.CultureInfo.InvariantCulture)
            Else
                _MoveRelativityByUnit = ""
            End If
        ElseIf Unit = 2 Then
            If Math.Abs(Value1) < Me.Resol / 1000 Then
                MessageBox.Show(" Value should be equal or bigger than resolution of controller", "Resolution Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                _MoveRelativityByUnit = ""
                Exit Function
            End If
            If Axis = 1 Then
                _MoveRelativityByUnit = "M:1" & GetAxisDir(Value1) & "U" & Math.Abs(Value1).ToString("0.##########", System.Globalization.CultureInfo.InvariantCulture)
            ElseIf Axis >= 1 AndAlso Axis <= MaxAxis Then
                _MoveRelativityByUnit = "M:" & Axis.ToString & GetAxisDir(Value1) & "U" & Math.Abs(Value1).ToString("0.##########", System.Globalization.CultureInfo.InvariantCulture)
            Else
                _MoveRelativityByUnit = ""
            End If
        ElseIf Unit = 3 Then
            If Math.Abs(Value1) < Me.Resol / 100000 Then
                MessageBox.Show(" Value should be equal or bigger than resolution of controller", "Resolution Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                _MoveRelativityByUnit = ""
                Exit Function
            End If
            If Axis = 1 Then
                _MoveRelativityByUnit = "M:1" & GetAxisDir(Value1) & "M" & Math.Abs(Value1).ToString("0.##########", System.Globalization.CultureInfo.InvariantCulture)
            ElseIf Axis >= 1 AndAlso Axis <= MaxAxis Then
                _MoveRelativityByUnit = "M:" & Axis.ToString & GetAxisDir(Value1) & "M" & Math.Abs(Value1).ToString("0.##########", System.Globalization.CultureInfo.InvariantCulture)
            Else
                _MoveRelativityByUnit = ""
            End If
        ElseIf Unit = 4 Then
            If Axis = 1 Then
                _MoveRelativityByUnit = "M:1" & GetAxisDir(Value1) & "D" & Math.Abs(Value1).ToString("0.##########", System.Globalization.CultureInfo.InvariantCulture)
            ElseIf Axis >= 1 AndAlso Axis <= MaxAxis Then
                _MoveRelativityByUnit = "M:" & Axis.ToString & GetAxisDir(Value1) & "D" & Math.Abs(Value1).ToString("0.##########", System.Globalization.CultureInfo.InvariantCulture)
            Else
                _MoveRelativityByUnit = ""
            End If
        Else
            _MoveRelativityByUnit = ""
        End If

    End Function
#End Region
#Region "絶対移動量"
    Private Function _MoveAbsolutely(ByVal Axis As Integer, ByVal Value1 As Integer) As String
        If Axis = 1 Then
            _MoveAbsolutely = "A:1" & GetAxisDir(Value1) & "P" & Math.Abs(Value1).ToString
        ElseIf Axis >= 1 AndAlso Axis <= MaxAxis Then
            _MoveAbsolutely = "A:" & Axis.ToString & GetAxisDir(Value1) & "P" & Math.Abs(Value1).ToString
        Else
            _MoveAbsolutely = ""

        End If
    End Function
    Private Function _MoveAbsolutelyW(ByVal Axis As Integer, ByVal Value1 As Integer, ByVal Value2 As Integer) As String
        If Axis = 0 Then
            _MoveAbsolutelyW = "A:W" & GetAxisDir(Value1) & "P" & Math.Abs(Value1).ToString & GetAxisDir(Value2) & "P" & Math.Abs(Value2).ToString
        Else
            _MoveAbsolutelyW = ""
        End If
    End Function
    ''' <summary>
    ''' Same unit letters and minimum checks as the relative builder, but the amount is an Integer,
    ''' so plain ToString is used. For example, unit 1, axis 1 and 120 with FC_411 gives "A:1+N120".
    ''' </summary>
    Private Function _MoveAbsolutelyByUnit(ByVal Unit As Integer, ByVal Axis As Integer, ByVal Value1 As Integer) As String
        If Unit = 1 Then
            ' Same comparison of the size as the relative version. Value1 is an Integer here, and
            ' Resol is at most 100, so for units 2 and 3 any amount of 1 or more passes.
            If Math.Abs(Value1) < Me.Resol Then
                MessageBox.Show(" Value should be equal or bigger than resolution of controller", "Resolution Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                _MoveAbsolutelyByUnit = ""
                Exit Function
            End If
            If Axis = 1 Then
                _MoveAbsolutelyByUnit = "A:1" & GetAxisDir(Value1) & "N" & Math.Abs(Value1).ToString
            ElseIf Axis >= 1 AndAlso Axis <= MaxAxis Then
                _MoveAbsolutelyByUnit = "A:" & Axis.ToString & GetAxisDir(Value1) & "N" & Math.Abs(Value1).ToString
            Else
                _MoveAbsolutelyByUnit = ""
            End If
        ElseIf Unit = 2 Then
            If Math.Abs(Value1) < Me.Resol / 1000 Then
                MessageBox.Show(" Value should be equal or bigger than resolution of controller", "Resolution Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                _MoveAbsolutelyByUnit = ""
                Exit Function
            End If
            If Axis = 1 Then
                _MoveAbsolutelyByUnit = "A:1" & GetAxisDir(Value1) & "U" & Math.Abs(Value1).ToString
            ElseIf Axis >= 1 AndAlso Axis <= MaxAxis Then
                _MoveAbsolutelyByUnit = "A:" & Axis.ToString & GetAxisDir(Value1) & "U" & Math.Abs(Value1).ToString
            Else
                _MoveAbsolutelyByUnit = ""
            End If
        ElseIf Unit = 3 Then
            If Math.Abs(Value1) < Me.Resol / 100000 Then
                MessageBox.Show(" Value should be equal or bigger than resolution of controller", "Resolution Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                _MoveAbsolutelyByUnit = ""
                Exit Function
            End If
            If Axis = 1 Then
                _MoveAbsolutelyByUnit = "A:1" & GetAxisDir(Value1) & "M" & Math.Abs(Value1).ToString
            ElseIf Axis >= 1 AndAlso Axis <= MaxAxis Then
                _MoveAbsolutelyByUnit = "A:" & Axis.ToString & GetAxisDir(Value1) & "M" & Math.Abs(Value1).ToString
            Else
                _MoveAbsolutelyByUnit = ""
            End If
        ElseIf Unit = 4 Then
            If Axis = 1 Then
                _MoveAbsolutelyByUnit = "A:1" & GetAxisDir(Value1) & "D" & Math.Abs(Value1).ToString
            ElseIf Axis >= 1 AndAlso Axis <= MaxAxis Then
                _MoveAbsolutelyByUnit = "A:" & Axis.ToString & GetAxisDir(Value1) & "D" & Math.Abs(Value1).ToString
            Else
                _MoveAbsolutelyByUnit = ""
            End If
        Else
            _MoveAbsolutelyByUnit = ""
        End If
    End Function
#End Region
#Region "ジョグ(微動)"
    ''' <summary>
    ''' Speed must be 0 to 10. Speed 10 is written as "H" and the others as their digit, after a
    ''' space. For example, axis 1, True and 3 gives "JY:1 +3", and axis 0, False and 10 gives "JY:W
    ''' -H". An out-of-range speed shows a dialog; a bad axis with a valid speed gives "" silently.
    ''' </summary>
    Private Function _Jog(ByVal Axis As Integer, ByVal Dir1 As Boolean, ByVal Speed As Integer) As String
        If Speed >= 0 AndAlso Speed <= 10 Then
            If Axis = 0 Then
                If Speed = 10 Then
                    _Jog = "JY:W " & GetAxisDir2(Dir1) & "H"
                Else
                    _Jog = "JY:W " & GetAxisDir2(Dir1) & Speed.ToString
                End If
            ElseIf Axis >= 1 AndAlso Axis <= MaxAxis Then
                If Speed = 10 Then
                    _Jog = "JY:" & Axis.ToString & " " & GetAxisDir2(Dir1) & "H"
                Else
                    _Jog = "JY:" & Axis.ToString & " " & GetAxisDir2(Dir1) & Speed.ToString
                End If
            Else
                _Jog = ""
            End If
        Else
            MessageBox.Show(" Speed Value should be between 0 and 10", "Speed Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            _Jog = ""
        End If
    End Function
#End Region
#Region "実行"
    ''' <summary>
    ''' Sent as a line of its own after an "M:" or "A:" command. Without it the move methods would
    ''' stop at sending the set command.
    ''' </summary>
    Private Function _Go() As String
        _Go = "G"
    End Function
#End Region
#Region "座標(0,0)に初期化"
    ''' <summary>
    ''' Axis 0 gives "R:W" and a valid axis gives "R:n". ResetPosition then expects a reply
    ''' containing "OK".
    ''' </summary>
    Private Function _ReturnLogicalOrigin(ByVal Axis As Integer) As String
        If Axis = 0 Then
            _ReturnLogicalOrigin = "R:W"
        ElseIf Axis >= 1 AndAlso Axis <= MaxAxis Then
            _ReturnLogicalOrigin = "R:" & Axis.ToString
        Else
            _ReturnLogicalOrigin = ""
        End If
    End Function
#End Region
#Region "緊急停止"
    ''' <summary>
    ''' Both commands are fixed and take no axis.
    ''' </summary>
    Private Function _StopStageEmergency() As String
        Return "L:E"
    End Function

    Private Function _RemoveEmergency() As String
        Return "BEC:"
    End Function

#End Region
#Region "停止"
    ''' <summary>
    ''' SKシリーズの駆動を停止する
    ''' </summary>
    ''' <param name="Axis">停止する軸</param>
    ''' <returns>停止コマンド</returns>
    ''' <remarks></remarks>
    Private Function _StopStage(ByVal Axis As Integer) As String
        ' Same axis rules as the origin builder. For example, 1 gives "L:1" and 5 gives "".
        If Axis = 0 Then
            _StopStage = "L:W"
        ElseIf Axis >= 1 AndAlso Axis <= MaxAxis Then
            _StopStage = "L:" & Axis.ToString
        Else
            _StopStage = ""
        End If
    End Function
#End Region
#Region "速度設定"
    ''' <summary>
    ''' Both speeds must lie in MinSpeed..MaxSpeed, and axis must be 0. For example, with FC_411,
    ''' (0, 10, 2.5) gives "D:WF10F2.5". MinSpeed is positive in every branch of the setter, so
    ''' negative speeds fail the check and Math.Abs never changes a value that gets through.
    ''' </summary>
    Private Function _SpeedW(ByVal Axis As Integer, ByVal Fast1 As Double, ByVal Fast2 As Double) As String
        If (Fast1 < Me.MinSpeed) OrElse (Fast1 > Me.MaxSpeed) OrElse (Fast2 < Me.MinSpeed) OrElse (Fast2 > Me.MaxSpeed) Then
            MessageBox.Show(" Speed set should be more than Min Speed and less than Max Speed ", "Speed Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            _SpeedW = ""
            Exit Function
        End If

        If Axis = 0 Then
            _SpeedW = "D:WF" & Math.Abs(Fast1).ToString("0.##########", System.Globalization.CultureInfo.InvariantCulture) & "F" & Math.Abs(Fast2).ToString("0.##########", System.Globalization.CultureInfo.InvariantCulture)
        Else
            _SpeedW = ""
        End If
    End Function

    ''' <summary>
    ''' An out-of-range speed jumps to oErr and returns "" without a dialog, unlike _SpeedW. For
    ''' example, axis 2 and 0.5 gives "D:2F0.5". Axis 0 gives "".
    ''' </summary>
    Private Function _Speed(ByVal Axis As Integer, ByVal Fast As Double) As String
        If (Fast < Me.MinSpeed) OrElse (Fast > Me.MaxSpeed) Then GoTo oErr
        If Axis >= 1 AndAlso Axis <= MaxAxis Then
            _Speed = "D:" & Axis.ToString & "F" & Math.Abs(Fast).ToString("0.##########", System.Globalization.CultureInfo.InvariantCulture)
        Else
            _Speed = ""
        End If
        Exit Function
oErr:
        _Speed = ""
    End Function
    ''' <summary>
    ''' Waits for ready, sends the jog command, then waits again, so the call returns only after the
    ''' controller next reports "R". Rejected input returns False after the first wait.
    ''' </summary>
    Public Function Jog(ByVal Axis As Integer, ByVal Dir1 As Boolean, ByVal Speed As Integer) As Boolean
        'Check Ready
        Dim retb As Boolean
        retb = Me.Wait_Ready(Axis)
        If retb = False Then
            Return False
        End If
        'Jog Positive
        retb = Me.SGWrite(Me._Jog(Axis, Dir1, Speed))
        If retb = False Then
            Return False
        End If
        'Check Ready
        retb = Me.Wait_Ready(Axis)
        If retb = False Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Every unit is checked against the same MinSpeed..MaxSpeed range, without scaling, and is
    ''' rejected silently. The axis is written as given and not checked against MaxAxis, so axis 0,
    ''' unit 2 and 1.5 gives "D:0U1.5".
    ''' </summary>
    Private Function _SpeedByUnit(ByVal Unit As Integer, ByVal Axis As Integer, ByVal Fast As Double) As String
        If Unit = 1 Then
            If (Fast < Me.MinSpeed) OrElse (Fast > Me.MaxSpeed) Then
                _SpeedByUnit = ""
                Exit Function
            End If
            _SpeedByUnit = "D:" & Axis.ToString & "N" & Math.Abs(Fast).ToString("0.##########", System.Globalization.CultureInfo.InvariantCulture)
        ElseIf Unit = 2 Then
            If (Fast < Me.MinSpeed) OrElse (Fast > Me.MaxSpeed) Then
                _SpeedByUnit = ""
                Exit Function
            End If
            _SpeedByUnit = "D:" & Axis.ToString & "U" & Math.Abs(Fast).ToString("0.##########", System.Globalization.CultureInfo.InvariantCulture)
        ElseIf Unit = 3 Then
            If (Fast < Me.MinSpeed) OrElse (Fast > Me.MaxSpeed) Then
                _SpeedByUnit = ""
                Exit Function
            End If
            _SpeedByUnit = "D:" & Axis.ToString & "M" & Math.Abs(Fast).ToString("0.##########", System.Globalization.CultureInfo.InvariantCulture)
        ElseIf Unit = 4 Then
            If (Fast < Me.MinSpeed) OrElse (Fast > Me.MaxSpeed) Then
                _SpeedByUnit = ""
                Exit Function
            End If
            _SpeedByUnit = "D:" & Axis.ToString & "D" & Math.Abs(Fast).ToString("0.##########", System.Globalization.CultureInfo.InvariantCulture)
        Else
            _SpeedByUnit = ""
        End If
    End Function
#End Region

#End Region

#Region "速度設定"
    ''' <summary>
    ''' These three wrappers send at once without waiting for ready. They return False when the
    ''' builder rejects the input or the send fails.
    ''' </summary>
    Public Function SpeedW(ByVal Axis As Integer, ByVal Fast1 As Double, ByVal Fast2 As Double) As Boolean
        Dim retb As Boolean
        retb = Me.SGWrite(Me._SpeedW(Axis, Fast1, Fast2))
        If retb = False Then
            Return False
        End If
        Return True
    End Function

    Public Function Speed(ByVal Axis As Integer, ByVal Fast As Double) As Boolean
        Dim retb As Boolean
        retb = Me.SGWrite(Me._Speed(Axis, Fast))
        If retb = False Then
            Return False
        End If
        Return True
    End Function

    Public Function SpeedByUnit(ByVal Unit As Integer, ByVal Axis As Integer, ByVal Fast As Double) As Boolean
        Dim retb As Boolean
        retb = Me.SGWrite(Me._SpeedByUnit(Unit, Axis, Fast))
        If retb = False Then
            Return False
        End If
        Return True
    End Function
#End Region

#Region "Stageステータス取得"
    ''' <summary>
    ''' Used by Wait_Ready on every poll, by GetPosition and by StatusQ.
    ''' </summary>
    Private Function _StatusQ() As String
        Return "Q:"
    End Function
    ''' <summary>
    ''' Waits for ready, queries "Q:", reads the reply and discards it, then waits again. It returns
    ''' only success or failure. Wait_Ready(0) makes any label show the first 19 characters of the
    ''' reply with spaces removed.
    ''' </summary>
    Public Function StatusQ() As Boolean
        'Check Ready
        Dim retb As Boolean
        retb = Me.Wait_Ready(0)
        If retb = False Then
            Return False
        End If
        'Write command
        retb = Me.SGWrite(Me._StatusQ)
        If retb = False Then
            Return False
        End If
        'Read answer
        Dim S As String = Nothing
        retb = Me.SGRead(S)
        If retb = False Then
            Return False
        End If
        'Check Ready
        retb = Me.Wait_Ready(0)
        If retb = False Then
            Return False
        End If

        Return True
    End Function
    Private Function _Status2() As String
        Return "!:"
    End Function
    ''' <summary>
    ''' Same shape as StatusQ but with "!:", a query that Wait_Ready also sends on every poll.
    ''' </summary>
    Public Function Status2() As Boolean
        'Check Ready
        Dim retb As Boolean
        retb = Me.Wait_Ready(0)
        If retb = False Then
            Return False
        End If
        'Write command
        retb = Me.SGWrite(Me._Status2)
        If retb = False Then
            Return False
        End If
        'Read answer
        Dim S As String = Nothing
        retb = Me.SGRead(S)
        If retb = False Then
            Return False
        End If
        'Check Ready
        retb = Me.Wait_Ready(0)
        If retb = False Then
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' For example, 0 gives "STS:", 1 gives "STS:1", and 2 or any other value gives "Q:". The &amp;
    ''' operator converts the Integer axis to text.
    ''' </summary>
    Private Function _Status3(ByVal Axis As Integer) As String
        If Axis = 0 Then
            Return "STS:"
        ElseIf Axis = 1 AndAlso Axis <= MaxAxis Then
            Return "STS:" & Axis
        Else
            Return "Q:"
        End If
    End Function
#End Region


#Region "Util"

    ''' <summary>
    ''' 座標値のALLを取得
    ''' </summary>
    ''' <param name="Qstatus">Q:HOGEHOGE</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Get_Coordinate_Value(ByVal Qstatus As String, ByVal Axis As Integer) As String
        ' Axis 2 takes the ten characters starting at index 10. Every axis except 0 and 2 takes
        ' the first ten. Spaces are removed and the text before the first comma is returned, so "
        ' -1200,   " gives "-1200". Axis 0 returns the first 19 characters without spaces, commas
        ' kept. A shorter reply, or a window with no comma, throws ArgumentOutOfRangeException.
        Dim chkPoint As Integer
        Select Case Axis
            Case 2
                chkPoint = 11
            Case 0
                chkPoint = 19
            Case Else
                chkPoint = 1
        End Select
        'Q:により取得される座標データのみを抽出
        Dim q As String
        If chkPoint = 19 Then
            q = Qstatus.Substring(0, chkPoint)
            Get_Coordinate_Value = q.Replace(" ", "")
        Else
            'ABS REL等の半角スペースを削除
            q = Qstatus.Substring(chkPoint - 1, 10)
            Dim s3 As String = q.Replace(" ", "")
            Get_Coordinate_Value = s3.Substring(0, s3.IndexOf(","))
        End If
    End Function
    ''' <summary>
    ''' 座標値以降のステータスを取得
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Get_Stage_Status() As String
        ' Each call does a full "!:" exchange on the port; it does not reread the last reply.
        Return inGet_Stage_Status()
    End Function
    ''' <summary>
    ''' contrller Mode取得
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Get_Mode() As String
        ' ConnectTest compares the reply to this query, upper-cased, against LOCAL, TEACH and
        ' REMOTE.
        Return "MODE?"
    End Function
    ''' <summary>
    ''' REMOTEモード設定
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' 接続確認時のLOCALモード判定でのみ使用
    ''' </remarks>
    Private Function Remote_Mode() As String
        Return "MODE:REMOTE"
    End Function
#End Region
    
    ''' <summary>
    ''' Set_Model_controller compares the reply to this query exactly against the model names.
    ''' </summary>
    Private Function Get_model() As String
        Return "MODEL:"
    End Function

    ''' <summary>
    ''' Controllerパラメータを設定
    ''' </summary>
    ''' <returns>接続確認：True</returns>
    Public Function Set_Model_controller() As Boolean
        'Models取得
        Dim S As String = String.Empty    'model name 
        ' Needs an open port. The reply must match exactly, case and hyphen included; for example
        ' "FC-611" loads the FC_611 limits. A failed read leaves S empty, and any unknown reply
        ' returns False with the current limits unchanged. Call this before range-checked commands
        ' so the checks use the connected model's limits.
        Me.SGWrite(Me.Get_model)
        Me.SGRead(S)

        Select Case S
            Case "FC-411"
                Me.ControllerType = Controller_Type.FC_411
                Return True
            Case "FC-611"
                Me.ControllerType = Controller_Type.FC_611
                Return True
            Case "FC-511"
                Me.ControllerType = Controller_Type.FC_511
                Return True
            Case "FC-111"
                Me.ControllerType = Controller_Type.FC_111
                Return True
            Case "FC-911"
                Me.ControllerType = Controller_Type.FC_911
                Return True

            Case Else
                Return False
        End Select


    End Function

End Class
