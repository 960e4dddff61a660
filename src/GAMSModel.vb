' Loads a GAMS optimization model through an external GAMSKEEP.EXE run and the native
' GAMSlink.dll, caches its variables, constraints and objectives, and serves them along with
' function values, gradients and a starting point. ReadGAMSFile settles paths and options through
' dialogs: it locates GAMSKEEP.EXE, picks the model file and a work directory, or offers to
' recover earlier work files. It then starts the progress form. StartModelReading depends on the
' fields ReadGAMSFile leaves behind; it runs GAMSKEEP unless recovering, then fills mvarStats,
' mvarVar, mvarCon and mvarObj in eight steps. The public accessors only read these arrays,
' checking indices against the counts in mvarStats. CleanUp releases the link and removes the work
' files, and most status-returning methods report success as -1.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Compatibility
<ProgIdAttribute("GAMSModel_NET.GAMSModel")> Partial Public Class GAMSModel
	''' <summary>
	''' Long-path form of the application folder. The constructor, StartModelReading, MakeWorkFiles
	''' and ShowHelp make it the current directory again before work that resolves relative names.
	''' </summary>
	Private MYPATH As String
	''' <summary>
	''' Counts filled by GStats in step 1 of StartModelReading. Every accessor's range check
	''' compares against these, so before a successful read they are zero and every indexed accessor
	''' raises.
	''' </summary>
	Private mvarStats As PrivateGAMSStatsType
	''' <summary>
	''' Indexed 0 to n_Var-1 in the link's variable numbering; mvarCon and mvarObj are likewise
	''' 0-based over constraints and objectives.
	''' </summary>
	Private mvarVar() As VarbStruct
	Private mvarCon() As FuncStruct
	Private mvarObj() As FuncStruct
	''' <summary>
	''' Directory holding the 225a subdirectory plus the .log and .lst files. ReadGAMSFile sets it;
	''' StartModelReading, SetDebugMode and CleanUp all work inside it.
	''' </summary>
	Private GAMSModelWorkDir As String
	Private GAMSKEEPPath As String
	Private GAMSFileToOpen As String
	Private mvarGAMSModelLocation As String
	Private mvarGAMSModelName As String
	''' <summary>
	''' Set True only when StartModelReading finishes every step and cleared only by a CleanUp whose
	''' GCleanUp succeeds; ReadGAMSFile checks it to release a previous model first.
	''' </summary>
	Private ModelAlreadyLoaded As Boolean
	Private mvarDebugMode As Boolean
	Private mvarAllowModelRecoveryAndSaving As Boolean
	Private mvarUseCustomWorkDir As Boolean
	Private mvarAllowCustomGAMSKEEPParameters As Boolean
	Private mvarDefaultWorkDir As String
	''' <summary>
	''' Status shared by ReadGAMSFile and StartModelReading: -1 success, 1 no GAMSKEEP.EXE, 2 no
	''' file or directory chosen, 3 GAMSKEEP launch failed, 4 GStats failed, 5 a per-item link call
	''' failed, 6 stopped or cancelled.
	''' </summary>
	Private ReadGAMSErrorCode As Short
	''' <summary>
	''' True on the recovery path, so StartModelReading reads the existing work files instead of
	''' running GAMSKEEP again.
	''' </summary>
	Private DontMakeWorkFiles As Boolean
	''' <summary>
	''' Function-type codes passed to GNVars, GRowData, GFuncEval and GGradEval; GetNVars accepts
	''' only these two values.
	''' </summary>
	Private Const c_Obj As Short = 0
	Private Const c_Con As Short = 1
	Private Const c_Min As Short = 21
	Private Const c_Max As Short = 22
	Private Structure BoundStruct
		Dim upr As Double
		Dim lwr As Double
	End Structure
	''' <summary>
	''' One model variable. NumConstraints comes from GVarData, while ConNum is built in step 7 from
	''' the constraints' VarNum lists and holds the indices of the constraints that use the
	''' variable.
	''' </summary>
	Private Structure VarbStruct
		Dim Name As String
		Dim Bound As BoundStruct
		Dim CurBound As BoundStruct
		Dim Type As Short
		Dim NumConstraints As Integer
		Dim ConNum() As Integer
	End Structure
	''' <summary>
	''' Shared by constraints and objectives. VarNum is sized to NumVars before GRowData fills the
	''' row. NumRealVars, NumIntVars and NumBinVars are tallied in step 8 from each listed
	''' variable's Type.
	''' </summary>
	Private Structure FuncStruct
		Dim Name As String
		Dim BoundType As Short
		Dim NumVars As Integer
		Dim VarNum() As Integer
		Dim NumRealVars As Integer
		Dim NumIntVars As Integer
		Dim NumBinVars As Integer
		Dim AlgShape As Short
		Dim LwrBound As Double
		Dim UprBound As Double
	End Structure
	''' <summary>
	''' Public subset of PrivateGAMSStatsType that GetStats hands to callers.
	''' </summary>
	Public Structure GAMSStatsType
		Dim n_Var As Integer
		Dim nBinVar As Integer
		Dim nIntVar As Integer
		Dim n_Con As Integer
		Dim n_Obj As Integer
		Dim nNLObj As Integer
		Dim nNLGenCon As Integer
		Dim nNZJacobian As Integer
		Dim nNZObj As Integer
	End Structure
	''' <summary>
	''' Passed ByRef to GStats, so its sequential field order and Integer types must match what the
	''' native side writes.
	''' </summary>
	Private Structure PrivateGAMSStatsType
		Dim n_Var As Integer
		Dim nBinVar As Integer
		Dim nIntVar As Integer
		Dim n_Con As Integer
		Dim n_Obj As Integer
		Dim nNLObj As Integer
		Dim nRanCon As Integer
		Dim nNLGenCon As Integer
		Dim nNLNetCon As Integer
		Dim nNLVarBoth As Integer
		Dim nNLIntVarBoth As Integer
		Dim nNLVarCon As Integer
		Dim nNLIntVarCon As Integer
		Dim nNLVarObj As Integer
		Dim nNLIntVarObj As Integer
		Dim nLinNetCon As Integer
		Dim nNZJacobian As Integer
		Dim nNZObj As Integer
	End Structure
#If Not STANDINS Then
	''' <summary>
	''' Native entry points. Each returns 0 on success and otherwise an error number that callers
	''' turn into text with GGetLastError. Strings marshal as ANSI BSTRs and arrays as SAFEARRAYs.
	''' </summary>
	Private Declare Function GStats Lib "GAMSlink.dll" (ByVal c_stub As String, ByRef GAMSStats As PrivateGAMSStatsType) As Integer
	Private Declare Function GVarData Lib "GAMSlink.dll" (ByVal VarNum As Integer, <MarshalAs(UnmanagedType.AnsiBStr)> ByRef VarbName As String, ByRef VarbType As Short, ByRef LowBound As Double, ByRef UpBound As Double, ByRef NumFuncs As Integer) As Integer
	Private Declare Function GNVars Lib "GAMSlink.dll" (ByVal FuncType As Integer, ByVal FuncNum As Integer, ByRef NumVars As Integer) As Integer
	Private Declare Function GVarLevels Lib "GAMSlink.dll" (<MarshalAs(UnmanagedType.SafeArray)> ByRef InitPt() As Double) As Integer
	Private Declare Function GRowData Lib "GAMSlink.dll" (ByVal FuncType As Integer, ByVal FuncNum As Integer, <MarshalAs(UnmanagedType.AnsiBStr)> ByRef FuncName As String, ByRef BoundType As Short, ByRef LowBound As Double, ByRef UpBound As Double, <MarshalAs(UnmanagedType.SafeArray)> ByRef VarNums() As Integer, ByRef AlgShape As Short) As Integer
	Private Declare Function GFuncEval Lib "GAMSlink.dll" (ByVal FuncType As Integer, ByVal FuncNum As Integer, <MarshalAs(UnmanagedType.SafeArray)> ByRef X() As Double, ByRef LHSVal As Double, ByRef evalErrs As Integer) As Integer
	Private Declare Function GGradEval Lib "GAMSlink.dll" (<MarshalAs(UnmanagedType.SafeArray)> ByRef G() As Double, ByVal FuncType As Integer, ByVal FuncNum As Integer, <MarshalAs(UnmanagedType.SafeArray)> ByRef X() As Double, ByRef LHSVal As Double, ByRef evalErrs As Integer) As Integer
	Private Declare Function GGetLastError Lib "GAMSlink.dll" (ByVal ErrNum As Integer, <MarshalAs(UnmanagedType.AnsiBStr)> ByRef ErrMsg As String) As Integer
	Private Declare Function GSetDebug Lib "GAMSlink.dll" (ByVal DebugOn As Boolean, ByVal DebugFileName As String, ByVal Append As Boolean) As Integer
	Private Declare Function GCleanUp Lib "GAMSlink.dll" () As Integer
	''' <summary>
	''' ANSI ShellExecute, used by OpenLocation to open folders, web pages and the help file with
	''' their associated program.
	''' </summary>
	Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpszOp As String, ByVal lpszFile As String, ByVal lpszParams As String, ByVal lpszDir As String, ByVal FsShowCmd As Integer) As Integer
#End If
	''' <summary>
	''' Assembly version joined as Major.Minor.Build.Revision, for example 1.2.0.0.
	''' </summary>
	Public ReadOnly Property Version() As String
		Get
			Dim vbver As System.Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
			Version = vbver.Major & "." & vbver.Minor & "." & vbver.Build & "." & vbver.Revision
		End Get
	End Property
	''' <summary>
	''' Fixes the current drive and directory to the application folder and sets defaults: recovery
	''' on, debug logging on, and the work directory "work" under that folder.
	''' </summary>
	Public Sub New()
		MYPATH = GetLongPathName(VB6.GetPath())
		ChDrive(MYPATH)
		ChDir(MYPATH)
		mvarAllowModelRecoveryAndSaving = True
		mvarUseCustomWorkDir = False
		mvarDebugMode = True
		mvarDefaultWorkDir = MYPATH & "\work"
	End Sub
	''' <summary>
	''' These three counts reflect the last GStats call and stay zero until a model has been read.
	''' </summary>
	Public ReadOnly Property NumCons() As Integer
		Get
			NumCons = mvarStats.n_Con
		End Get
	End Property
	Public ReadOnly Property NumObjs() As Integer
		Get
			NumObjs = mvarStats.n_Obj
		End Get
	End Property
	Public ReadOnly Property NumVars() As Integer
		Get
			NumVars = mvarStats.n_Var
		End Get
	End Property
	''' <summary>
	''' Default property, so model(3) gives the number of constraints that contain variable 3. This
	''' getter and every accessor below raise the same error number for an out-of-range index.
	''' </summary>
	Default Public ReadOnly Property VarbNumCons(ByVal VarNum As Integer) As Integer
		Get
			If VarNum >= 0 And VarNum < mvarStats.n_Var Then
				VarbNumCons = mvarVar(VarNum).NumConstraints
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in VarbNumCons: " & VarNum & " is not a valid variable number")
			End If
		End Get
	End Property
	Public ReadOnly Property VarbUpperBound(ByVal VarNum As Integer) As Double
		Get
			If VarNum >= 0 And VarNum < mvarStats.n_Var Then
				VarbUpperBound = mvarVar(VarNum).Bound.upr
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in VarbUpperBound: " & VarNum & " is not a valid variable number")
			End If
		End Get
	End Property
	Public ReadOnly Property VarbLowerBound(ByVal VarNum As Integer) As Double
		Get
			If VarNum >= 0 And VarNum < mvarStats.n_Var Then
				VarbLowerBound = mvarVar(VarNum).Bound.lwr
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in VarbLowerBound: " & VarNum & " is not a valid variable number")
			End If
		End Get
	End Property
	Public ReadOnly Property VarbName(ByVal VarNum As Integer) As String
		Get
			If VarNum >= 0 And VarNum < mvarStats.n_Var Then
				VarbName = mvarVar(VarNum).Name
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in VarbName: " & VarNum & " is not a valid variable number")
			End If
		End Get
	End Property
	''' <summary>
	''' Raw type code from GVarData; step 8 of StartModelReading counts codes 6, 7 and 8 and ignores
	''' any other code.
	''' </summary>
	Public ReadOnly Property VarbType(ByVal VarNum As Integer) As Short
		Get
			If VarNum >= 0 And VarNum < mvarStats.n_Var Then
				VarbType = mvarVar(VarNum).Type
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in VarbType: " & VarNum & " is not a valid variable number")
			End If
		End Get
	End Property
	Public ReadOnly Property ConName(ByVal ConNum As Integer) As String
		Get
			If ConNum >= 0 And ConNum < mvarStats.n_Con Then
				ConName = mvarCon(ConNum).Name
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in ConName: " & ConNum & " is not a valid constraint number")
			End If
		End Get
	End Property
	Public ReadOnly Property ConNumVars(ByVal ConNum As Integer) As Integer
		Get
			If ConNum >= 0 And ConNum < mvarStats.n_Con Then
				ConNumVars = mvarCon(ConNum).NumVars
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in ConNumVars: " & ConNum & " is not a valid constraint number")
			End If
		End Get
	End Property
	''' <summary>
	''' Raw shape code returned by GRowData, passed through unchanged.
	''' </summary>
	Public ReadOnly Property ConAlgShape(ByVal ConNum As Integer) As Short
		Get
			If ConNum >= 0 And ConNum < mvarStats.n_Con Then
				ConAlgShape = mvarCon(ConNum).AlgShape
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in ConAlgShape: " & ConNum & " is not a valid constraint number")
			End If
		End Get
	End Property
	Public ReadOnly Property ConNumRealVars(ByVal ConNum As Integer) As Integer
		Get
			If ConNum >= 0 And ConNum < mvarStats.n_Con Then
				ConNumRealVars = mvarCon(ConNum).NumRealVars
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in ConNumRealVars: " & ConNum & " is not a valid constraint number")
			End If
		End Get
	End Property
	Public ReadOnly Property ConNumIntVars(ByVal ConNum As Integer) As Integer
		Get
			If ConNum >= 0 And ConNum < mvarStats.n_Con Then
				ConNumIntVars = mvarCon(ConNum).NumIntVars
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in ConNumIntVars: " & ConNum & " is not a valid constraint number")
			End If
		End Get
	End Property
	Public ReadOnly Property ConNumBinVars(ByVal ConNum As Integer) As Integer
		Get
			If ConNum >= 0 And ConNum < mvarStats.n_Con Then
				ConNumBinVars = mvarCon(ConNum).NumBinVars
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in ConNumBinVars: " & ConNum & " is not a valid constraint number")
			End If
		End Get
	End Property
	''' <summary>
	''' Returns the BoundType GRowData reported for the row.
	''' </summary>
	Public ReadOnly Property ConType(ByVal ConNum As Integer) As Short
		Get
			If ConNum >= 0 And ConNum < mvarStats.n_Con Then
				ConType = mvarCon(ConNum).BoundType
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in ConType: " & ConNum & " is not a valid constraint number")
			End If
		End Get
	End Property
	Public ReadOnly Property ConLowerBound(ByVal ConNum As Integer) As Double
		Get
			If ConNum >= 0 And ConNum < mvarStats.n_Con Then
				ConLowerBound = mvarCon(ConNum).LwrBound
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in ConLowerBound: " & ConNum & " is not a valid constraint number")
			End If
		End Get
	End Property
	Public ReadOnly Property ConUpperBound(ByVal ConNum As Integer) As Double
		Get
			If ConNum >= 0 And ConNum < mvarStats.n_Con Then
				ConUpperBound = mvarCon(ConNum).UprBound
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in ConUpperBound: " & ConNum & " is not a valid constraint number")
			End If
		End Get
	End Property
	Public ReadOnly Property ObjName(ByVal ObjNum As Integer) As String
		Get
			If ObjNum >= 0 And ObjNum < mvarStats.n_Obj Then
				ObjName = mvarObj(ObjNum).Name
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in ObjName: " & ObjNum & " is not a valid objective number")
			End If
		End Get
	End Property
	''' <summary>
	''' Same BoundType field as ConType uses; GetObjData hands it out as ObjSense.
	''' </summary>
	Public ReadOnly Property ObjType(ByVal ObjNum As Integer) As Short
		Get
			If ObjNum >= 0 And ObjNum < mvarStats.n_Obj Then
				ObjType = mvarObj(ObjNum).BoundType
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in ObjType: " & ObjNum & " is not a valid objective number")
			End If
		End Get
	End Property
	Public ReadOnly Property ObjAlgShape(ByVal ObjNum As Integer) As Short
		Get
			If ObjNum >= 0 And ObjNum < mvarStats.n_Obj Then
				ObjAlgShape = mvarObj(ObjNum).AlgShape
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in ObjAlgShape: " & ObjNum & " is not a valid objective number")
			End If
		End Get
	End Property
	Public ReadOnly Property ObjNumVars(ByVal ObjNum As Integer) As Integer
		Get
			If ObjNum >= 0 And ObjNum < mvarStats.n_Obj Then
				ObjNumVars = mvarObj(ObjNum).NumVars
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in ObjNumVars: " & ObjNum & " is not a valid objective number")
			End If
		End Get
	End Property
	Public ReadOnly Property ObjNumRealVars(ByVal ObjNum As Integer) As Integer
		Get
			If ObjNum >= 0 And ObjNum < mvarStats.n_Obj Then
				ObjNumRealVars = mvarObj(ObjNum).NumRealVars
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in ObjNumRealVars: " & ObjNum & " is not a valid objective number")
			End If
		End Get
	End Property
	Public ReadOnly Property ObjNumIntVars(ByVal ObjNum As Integer) As Integer
		Get
			If ObjNum >= 0 And ObjNum < mvarStats.n_Obj Then
				ObjNumIntVars = mvarObj(ObjNum).NumIntVars
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in ObjNumIntVars: " & ObjNum & " is not a valid objective number")
			End If
		End Get
	End Property
	Public ReadOnly Property ObjNumBinVars(ByVal ObjNum As Integer) As Integer
		Get
			If ObjNum >= 0 And ObjNum < mvarStats.n_Obj Then
				ObjNumBinVars = mvarObj(ObjNum).NumBinVars
			Else
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in ObjNumBinVars: " & ObjNum & " is not a valid objective number")
			End If
		End Get
	End Property
	''' <summary>
	''' For a variable whose NumConstraints is 0, step 7 never allocates ConNum.
	''' </summary>
	Public Sub VarConNum(ByVal VarNum As Integer, ByRef ConNum() As Integer)
		If VarNum >= 0 And VarNum < mvarStats.n_Var Then
			ConNum = VB6.CopyArray(mvarVar(VarNum).ConNum)
		Else
			Err.Raise(-2147220973, , "GAMSFileReader.dll error in VarConNum: " & VarNum & " is not a valid variable number")
		End If
	End Sub
	Public Sub ConVarNum(ByVal ConNum As Integer, ByRef VarNum() As Integer)
		If ConNum >= 0 And ConNum < mvarStats.n_Con Then
			VarNum = VB6.CopyArray(mvarCon(ConNum).VarNum)
		Else
			Err.Raise(-2147220973, , "GAMSFileReader.dll error in ConVarNum: " & ConNum & " is not a valid constraint number")
		End If
	End Sub
	Public Sub ObjVarNum(ByVal ObjNum As Integer, ByRef VarNum() As Integer)
		If ObjNum >= 0 And ObjNum < mvarStats.n_Obj Then
			VarNum = VB6.CopyArray(mvarObj(ObjNum).VarNum)
		Else
			Err.Raise(-2147220973, , "GAMSFileReader.dll error in ObjVarNum: " & ObjNum & " is not a valid objective number")
		End If
	End Sub
	''' <summary>
	''' Shows a fixed message box with version and author credit text.
	''' </summary>
	Public Sub DisplayAuthor()
		Dim AuthorString As String
		AuthorString = "Version 0.1, May 2003" & vbCrLf & vbCrLf
		AuthorString = AuthorString & "Alex Example" & vbCrLf
		AuthorString = AuthorString & "alex@mail.example" & vbCrLf
		AuthorString = AuthorString & "   for" & vbCrLf
		AuthorString = AuthorString & "Sam Sample" & vbCrLf
		AuthorString = AuthorString & "Systems and Computer Engineering" & vbCrLf
		AuthorString = AuthorString & "Example University, Sampletown" & vbCrLf
		AuthorString = AuthorString & "sam@university.example" & vbCrLf
		MsgBox(AuthorString, , "Author of GAMS File Reader Object")
	End Sub
	''' <summary>
	''' ByRef flags are only read and copied into the matching fields. Returns 1 or 2 when a dialog
	''' step aborts, 6 on cancel and 0 on an unexpected error. Otherwise it returns the shared
	''' status as it stands once the progress form's Start returns.
	''' </summary>
	Public Function ReadGAMSFile(ByRef UseCustomWorkDir As Boolean, ByRef AllowModelRecoveryAndSaving As Boolean, ByRef AllowCustomGAMSKEEPParameters As Boolean, ByRef DebugMode As Boolean) As Short
		On Error GoTo errreadgams
		' With recovery allowed, CleanUp asks before deleting the previous model's work files;
		' without it they are deleted silently.
		If ModelAlreadyLoaded Then CleanUp(mvarAllowModelRecoveryAndSaving)
		DontMakeWorkFiles = False
		mvarUseCustomWorkDir = UseCustomWorkDir
		mvarAllowModelRecoveryAndSaving = AllowModelRecoveryAndSaving
		mvarDebugMode = DebugMode
		mvarAllowCustomGAMSKEEPParameters = AllowCustomGAMSKEEPParameters
		GAMSModelWorkDir = mvarDefaultWorkDir
		' GetGAMSKEEPPath returns -1 only once a file named GAMSKEEP.EXE has been found.
		ReadGAMSErrorCode = GetGAMSKEEPPath()
		If ReadGAMSErrorCode <> -1 Then
			ReadGAMSErrorCode = 1
			MsgBox("GAMSKEEP.EXE not found." & vbCrLf & "Model reading aborted.")
			Return ReadGAMSErrorCode
		End If
		If mvarAllowModelRecoveryAndSaving Then
			If mvarUseCustomWorkDir Then
				If MsgBoxResult.Yes = MsgBox("Would you like to recover a previously loaded model?", MsgBoxStyle.YesNo, "Recover a Model") Then
					' Unlike a new model's storage location, the recovered directory is checked as
					' chosen, without a model-name subdirectory appended.
					GAMSModelWorkDir = Me.ShowDirectoryDialog("Choose a directory where a model's work files were previously saved")
					If GAMSModelWorkDir <> "" Then
						If OldModelFilesExist(GAMSModelWorkDir) Then
							DontMakeWorkFiles = True
							' The jump skips the file chooser, the stale-file deletion and the
							' progress messages for the GAMSKEEP run.
							GoTo Found225alistingfile
						Else
							ReadGAMSErrorCode = 2
							MsgBox("No model was found within that directory!" & vbCrLf & "Model reading aborted.")
							Return ReadGAMSErrorCode
						End If
					Else : 'empty string returned
						ReadGAMSErrorCode = 2
						MsgBox("No/Invalid directory chosen." & vbCrLf & "Model reading aborted.")
						Return ReadGAMSErrorCode
					End If
				End If
			ElseIf Not mvarUseCustomWorkDir Then
				' Without a custom work dir, recovery is offered only when the default directory
				' still holds a complete 225a set.
				If OldModelFilesExist(mvarDefaultWorkDir) Then
					If MsgBoxResult.Yes = MsgBox("It is possible to recover the most recently loaded model." & vbCrLf & "Would you like to recover it?", MsgBoxStyle.YesNo, "Recover Old Model") Then
						GAMSModelWorkDir = mvarDefaultWorkDir
						DontMakeWorkFiles = True
						GoTo Found225alistingfile
					End If
				End If
			End If
		End If
' Reached when recovery is off, declined or unavailable.
RunGAMSFileChooser:
		ReadGAMSErrorCode = GetFileToOpen(GAMSFileToOpen)
		If ReadGAMSErrorCode <> -1 Then
			ReadGAMSErrorCode = 2
			MsgBox("No file chosen." & vbCrLf & "Model reading aborted.")
			Return ReadGAMSErrorCode
		End If
		If mvarUseCustomWorkDir Then
			' The storage question is asked only in custom mode; answering No or not being in
			' custom mode uses mvarDefaultWorkDir.
			If MsgBoxResult.Yes = MsgBox("Would you like to specify a directory to store this model's work files? " & vbCrLf & "These files can be preserved so that they can be recovered at another time for faster loading." & vbCrLf & vbCrLf & "Clicking 'No' will store the work files in the default location, " & vbCrLf & mvarDefaultWorkDir, MsgBoxStyle.YesNo Or MsgBoxStyle.Question) Then
ReturnToChooseLocation:
				' GetModelStorageLocation appends the model's base name, so GAMSModelWorkDir ends
				' up as a subdirectory of the folder picked.
				ReadGAMSErrorCode = GetModelStorageLocation(GAMSModelWorkDir)
				If ReadGAMSErrorCode <> -1 Then
					ReadGAMSErrorCode = 2
					MsgBox("No/Invalid storage location specified." & vbCrLf & "Model reading aborted.")
					Return ReadGAMSErrorCode
				Else
					If OldModelFilesExist(GAMSModelWorkDir) Then
						Dim YesNoCancelResponse As Integer
						YesNoCancelResponse = MsgBox("Work files already exist in this location." & vbCrLf & "Would you like to overwrite them?" & vbCrLf & "Clicking 'No' will allow you to select a different directory.", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Exclamation, "Overwrite Existing Work Files?")
						' Yes continues, and the existing files are removed at the
						' OldModelFilesExist check below.
						If YesNoCancelResponse = MsgBoxResult.Yes Then
						ElseIf YesNoCancelResponse = MsgBoxResult.No Then
							' No reopens the folder picker; Cancel returns 6.
							GoTo ReturnToChooseLocation
						Else : 'cancel
							ReadGAMSFile = 6
							Exit Function
						End If
					End If
				End If
			Else
				GAMSModelWorkDir = mvarDefaultWorkDir
			End If
		ElseIf Not mvarUseCustomWorkDir Then
			GAMSModelWorkDir = mvarDefaultWorkDir
		End If
		' Removes earlier work files so GAMSKEEP writes into an empty 225a. OldModelFilesExist
		' itself already deletes a 225a folder that lacks GAMSCNTR.SCR.
		If OldModelFilesExist(GAMSModelWorkDir) Then DeleteWorkFiles(GAMSModelWorkDir, False)
		' The bar and stop button stay hidden during the GAMSKEEP run; StartModelReading shows
		' them once loading begins.
		frmProgress.DefInstance.setFormTitle("Progress: Processing GAMS Model using GAMSKEEP.EXE...")
		frmProgress.DefInstance.setMessage("Processing the model... please wait...")
		frmProgress.DefInstance.hideProgressBar()
		frmProgress.DefInstance.hideStopButton()
Found225alistingfile:
		frmProgress.DefInstance.SetParent = Me
		frmProgress.DefInstance.Start()
		' At this point the shared status holds whatever value StartModelReading left, or -1 from
		' the last dialog step.
		ReadGAMSFile = ReadGAMSErrorCode
		Exit Function
' Any runtime error in the dialog sequence returns 0 and closes the progress form.
errreadgams:
		MsgBox("Unknown Error in GAMSFileReader.dll." & vbCrLf & "Model reading aborted.")
		MsgBox(Err.Description)
		ReadGAMSFile = 0
		frmProgress.DefInstance.CloseWindow()
	End Function
	''' <summary>
	''' Relies on GAMSKEEPPath, GAMSFileToOpen, GAMSModelWorkDir and DontMakeWorkFiles as set by
	''' ReadGAMSFile, so it must run after ReadGAMSFile. It reports its outcome only through the
	''' shared status, using codes 3 to 6 on failure.
	''' </summary>
	Friend Sub StartModelReading()
		Dim errstring As String
		Dim VarIdx As Integer
		Dim Count, Count2 As Integer
		Dim WarnError As Short
		If Not DontMakeWorkFiles Then
			' MakeWorkFiles returns -1 only after the GAMSKEEP process has exited; 0 covers both a
			' Shell failure and a raised error.
			ReadGAMSErrorCode = MakeWorkFiles(GAMSKEEPPath, GAMSFileToOpen)
			If ReadGAMSErrorCode <> -1 Then
				'error in running Gamskeep - launch failed.
				ReadGAMSErrorCode = 3
				MsgBox("GAMSKEEP.exe launch failed." & vbCrLf & "Model reading aborted.", MsgBoxStyle.OKOnly, "GAMSFileReader")
				frmProgress.DefInstance.CloseWindow()
				Exit Sub
			End If
		End If
		frmProgress.DefInstance.setFormTitle("Progress: Loading GAMS Model...")
		frmProgress.DefInstance.setMin(0)
		frmProgress.DefInstance.setMax(8)
		frmProgress.DefInstance.showProgressBar()
		frmProgress.DefInstance.showStopButton()
		' Must follow MakeWorkFiles. With debug on, SetDebugMode creates Debug.log in the work
		' directory, which MakeWorkFiles creates when it is missing. On recovery the directory
		' already exists.
		SetDebugMode(mvarDebugMode)
		frmProgress.DefInstance.setProgress(0)
		frmProgress.DefInstance.setMessage("Retrieving Model Statistics...  (step 1 of 8)")
		ChDrive(MYPATH)
		ChDir(MYPATH)
		' GStats is pointed at the same 225a subdirectory that OldModelFilesExist tests for
		' GAMSCNTR.SCR.
		WarnError = GStats(GAMSModelWorkDir & "\225a", mvarStats)

		If WarnError <> 0 Then
			GGetLastError(WarnError, errstring)
			MsgBox("Error in retrieving statistics.  " & Chr(34) & errstring & Chr(34) & " (" & WarnError & ")." & vbCrLf & "Model reading aborted.", MsgBoxStyle.Exclamation, "GAMSFileReader")
			' Codes 101 and 102 only add an explanation and then take the log-viewing exit below,
			' like any other GStats error.
			If WarnError = 101 Then
				If MsgBoxResult.Yes = MsgBox("This error could be caused by not having the MPECDUMP update installed.: " & vbCrLf & "Please see http://www.gams.com/update for the update." & vbCrLf & "Click Yes to go to this webpage now", MsgBoxStyle.YesNo) Then
					OpenLocation("http://www.gams.com/update")
					ShowHelp()
				End If
			ElseIf WarnError = 102 Then
				MsgBox("This error probably means one of two things: " & vbCrLf & vbCrLf & _
				"1.  In your model, you have a line such as 'option nl=conopt,' which tells gamskeep.exe to try to use a specific solver" & vbCrLf & _
				"    (conopt in this example), one that does not require row counts to be written." & vbCrLf & _
				"    Removing options that force the use of other solvers will allow GAMSFileReader to load the model." & vbCrLf & _
				"    or" & vbCrLf & _
				"2.  The model you are trying to load exceeds the GAMS distribution demo model size limits.")

			ElseIf WarnError = 106 Then
				' Error 106 alone exits without the log viewer, through CleanUpGetGAMSModel.
				MsgBox("Objective variable can only appear in objective equation.", MsgBoxStyle.Exclamation, "GAMSFileReader")
				ReadGAMSErrorCode = 4
				GoTo CleanUpGetGAMSModel
			End If
			ReadGAMSErrorCode = 4
			GoTo NotVeryGoodEndGetGAMSModel
		End If
		' The stop flag is checked between steps. Stopping leads to EndGetGAMSModel, which sets
		' status 6 and deletes the work files without asking.
		If frmProgress.DefInstance.StopNow Then GoTo EndGetGAMSModel
		' ReDim without Preserve gives fresh zeroed structures, so the step 8 counters and ConNum
		' lists start empty on every read. The constraint and objective arrays are reallocated
		' only when their count is positive.
		ReDim mvarVar(0 To mvarStats.n_Var - 1) 'allocate memory for the variables
		If mvarStats.n_Con > 0 Then
			ReDim mvarCon(0 To mvarStats.n_Con - 1) 'allocate memory for the constraints
		End If
		If mvarStats.n_Obj > 0 Then
			ReDim mvarObj(0 To mvarStats.n_Obj - 1) 'allocate memory for the objectives
		End If
		If mvarStats.n_Con = 0 Then
			MsgBox("Model has no constraints!", , "Warning")
		End If
		If mvarStats.n_Obj = 0 Then
			MsgBox("Model has no objectives!", , "Warning")
		End If
		frmProgress.DefInstance.setProgress(1)
		frmProgress.DefInstance.setMessage("Filling in Variable Data...  (step 2 of 8)")
		For VarIdx = 0 To mvarStats.n_Var - 1
			' GVarData writes name, type, bounds and constraint count straight into this
			' variable's slot through the ByRef arguments.
			WarnError = GVarData(VarIdx, mvarVar(VarIdx).Name, mvarVar(VarIdx).Type, mvarVar(VarIdx).Bound.lwr, mvarVar(VarIdx).Bound.upr, mvarVar(VarIdx).NumConstraints)
			' Only positive return codes count as errors in the per-item loops.
			If WarnError > 0 Then
				' something went wrong.
				GGetLastError(WarnError, errstring)
				MsgBox("Problem with GVarData call in GAMSLink.dll.  " & Chr(34) & errstring & Chr(34) & " (" & WarnError & ")." & vbCrLf & "Model reading aborted.", MsgBoxStyle.Exclamation, "GAMSFileReader")
				ReadGAMSErrorCode = 5
				GoTo NotVeryGoodEndGetGAMSModel
			End If
		Next VarIdx
		If frmProgress.DefInstance.StopNow Then GoTo EndGetGAMSModel
		frmProgress.DefInstance.setProgress(2)
		frmProgress.DefInstance.setMessage("Cross-Referencing Variables in Constraints...  (step 3 of 8)")
		For Count = 0 To mvarStats.n_Con - 1
			WarnError = GNVars(c_Con, Count, mvarCon(Count).NumVars)
			If WarnError > 0 Then
				GGetLastError(WarnError, errstring)
				MsgBox("Problem with GNVars call in GAMSLink.dll.  " & Chr(34) & errstring & Chr(34) & " (" & WarnError & ")." & vbCrLf & "Model reading aborted.", MsgBoxStyle.Exclamation, "GAMSFileReader")
				ReadGAMSErrorCode = 5
				GoTo NotVeryGoodEndGetGAMSModel
			End If
			' Sized to NumVars so that GRowData in step 5 receives an array of that length; for a
			' row with 0 variables this is ReDim(-1), an empty array.
			ReDim mvarCon(Count).VarNum(mvarCon(Count).NumVars - 1)
		Next Count
		If frmProgress.DefInstance.StopNow Then GoTo EndGetGAMSModel
		frmProgress.DefInstance.setProgress(3)
		frmProgress.DefInstance.setMessage("Cross-Referencing Variables in Objectives...  (step 4 of 8)")
		For Count = 0 To mvarStats.n_Obj - 1
			WarnError = GNVars(c_Obj, Count, mvarObj(Count).NumVars)
			If WarnError > 0 Then
				GGetLastError(WarnError, errstring)
				MsgBox("Problem with GNVars call in GAMSLink.dll.  " & Chr(34) & errstring & Chr(34) & " (" & WarnError & ")." & vbCrLf & "Model reading aborted.", MsgBoxStyle.Exclamation, "GAMSFileReader")
				ReadGAMSErrorCode = 5
				GoTo NotVeryGoodEndGetGAMSModel
			End If
			ReDim mvarObj(Count).VarNum(mvarObj(Count).NumVars - 1)
		Next Count
		If frmProgress.DefInstance.StopNow Then GoTo EndGetGAMSModel
		frmProgress.DefInstance.setProgress(4)
		frmProgress.DefInstance.setMessage("Filling in Constraint Data...  (step 5 of 8)")
		For Count = 0 To mvarStats.n_Con - 1
			' get this constraint.
			WarnError = GRowData(c_Con, Count, mvarCon(Count).Name, mvarCon(Count).BoundType, mvarCon(Count).LwrBound, mvarCon(Count).UprBound, mvarCon(Count).VarNum, mvarCon(Count).AlgShape)
			If WarnError > 0 Then
				GGetLastError(WarnError, errstring)
				MsgBox("Problem with GRowData call in GAMSLink.dll.  " & Chr(34) & errstring & Chr(34) & " (" & WarnError & ")." & vbCrLf & "Model reading aborted.", MsgBoxStyle.Exclamation, "GAMSFileReader")
				ReadGAMSErrorCode = 5
				GoTo NotVeryGoodEndGetGAMSModel
			End If
		Next Count
		If frmProgress.DefInstance.StopNow Then GoTo EndGetGAMSModel
		frmProgress.DefInstance.setProgress(5)
		frmProgress.DefInstance.setMessage("Filling in Objective Data...  (step 6 of 8)")
		For Count = 0 To mvarStats.n_Obj - 1
			WarnError = GRowData(c_Obj, Count, mvarObj(Count).Name, mvarObj(Count).BoundType, mvarObj(Count).LwrBound, mvarObj(Count).UprBound, mvarObj(Count).VarNum, mvarObj(Count).AlgShape)
			If WarnError > 0 Then
				GGetLastError(WarnError, errstring)
				MsgBox("Problem with GRowData call in GAMSLink.dll.  " & Chr(34) & errstring & Chr(34) & " (" & WarnError & ")." & vbCrLf & "Model reading aborted.", MsgBoxStyle.Exclamation, "GAMSFileReader")
				ReadGAMSErrorCode = 5
				GoTo NotVeryGoodEndGetGAMSModel
			End If
		Next Count
		'*** Create constraint references of variables ***
		If frmProgress.DefInstance.StopNow Then GoTo EndGetGAMSModel
		frmProgress.DefInstance.setProgress(6)
		frmProgress.DefInstance.setMessage("Cross-Referencing Constraints in Variables...  (step 7 of 8)")
		' A variable with constraints first gets a one-slot ConNum. Each append then writes into
		' the last slot and grows the array by one, so the array always carries one spare slot
		' until the trim below.
		For VarIdx = 0 To mvarStats.n_Var - 1
			If mvarVar(VarIdx).NumConstraints > 0 Then ReDim mvarVar(VarIdx).ConNum(0)
		Next VarIdx
		For Count = 0 To mvarStats.n_Con - 1
			' A nonzero NumVars counts as True here.
			If mvarCon(Count).NumVars Then
				For Count2 = 0 To mvarCon(Count).NumVars - 1
					' = Count means variable belonging to constraint Count.
					mvarVar(mvarCon(Count).VarNum(Count2)).ConNum(UBound(mvarVar(mvarCon(Count).VarNum(Count2)).ConNum)) = Count
					ReDim Preserve mvarVar(mvarCon(Count).VarNum(Count2)).ConNum(UBound(mvarVar(mvarCon(Count).VarNum(Count2)).ConNum) + 1)
				Next Count2
			Else
				If MsgBoxResult.No = MsgBox("Constraint " & mvarCon(Count).Name & " has no variables!" & vbCrLf & "Continue reading model?", MsgBoxStyle.YesNo, "Warning") Then
					GoTo EndGetGAMSModel
				End If
			End If
		Next Count
		' Drops the spare slot. A variable in constraints 2 and 5 goes from (0) to write 2, grows
		' to (0 to 1), writes 5, grows to (0 to 2), and is trimmed to (0 to 1) holding 2 and 5.
		For VarIdx = 0 To mvarStats.n_Var - 1
			If mvarVar(VarIdx).NumConstraints > 0 Then
				ReDim Preserve mvarVar(VarIdx).ConNum(UBound(mvarVar(VarIdx).ConNum) - 1)
			End If
		Next VarIdx
		If frmProgress.DefInstance.StopNow Then GoTo EndGetGAMSModel
		' An objective with no variables asks the user; answering No ends through EndGetGAMSModel
		' with status 6.
		For Count = 0 To mvarStats.n_Obj - 1
			If mvarObj(Count).NumVars = 0 Then
				If MsgBoxResult.No = MsgBox("Objective " & mvarObj(Count).Name & " has no variables!" & vbCrLf & "Continue reading model?", MsgBoxStyle.YesNo, "Warning") Then
					GoTo EndGetGAMSModel
				End If
			End If
		Next Count
		frmProgress.DefInstance.setProgress(7)
		frmProgress.DefInstance.setMessage("Getting Number of each Variable Type...  (step 8 of 8)")
		' allocate a value to NumRealVar, NumIntVar and NumBinVar for each constraint and objective.
		For Count = 0 To mvarStats.n_Con - 1
			For Count2 = 0 To mvarCon(Count).NumVars - 1
				Select Case mvarVar(mvarCon(Count).VarNum(Count2)).Type
					Case 6 'real (continuous) var
						IncL(mvarCon(Count).NumRealVars)
					Case 7 'integer var
						IncL(mvarCon(Count).NumIntVars)
					Case 8 'binary var
						IncL(mvarCon(Count).NumBinVars)
				End Select
			Next Count2
		Next Count
		For Count = 0 To mvarStats.n_Obj - 1
			For Count2 = 0 To mvarObj(Count).NumVars - 1
				Select Case mvarVar(mvarObj(Count).VarNum(Count2)).Type
					Case 6 'real (continuous) var
						IncL(mvarObj(Count).NumRealVars)
					Case 7 'integer var
						IncL(mvarObj(Count).NumIntVars)
					Case 8 'binary var
						IncL(mvarObj(Count).NumBinVars)
				End Select
			Next Count2
		Next Count
		' remember that this model has been read in so it is not necesary to do this again.
		If Not frmProgress.DefInstance.StopNow Then
			frmProgress.DefInstance.CloseWindow()
			ModelAlreadyLoaded = True
			Exit Sub
		End If
' Stop or decline path: CleanUp(False) releases the link and deletes the work files without
' asking, including recovered ones.
EndGetGAMSModel:
		ReadGAMSErrorCode = 6
		frmProgress.DefInstance.CloseWindow()
		CleanUp(False)
		Exit Sub
' Error path that keeps the work files so their .log and .lst files can be inspected. It calls
' GCleanUp directly, so no files are deleted and ModelAlreadyLoaded stays False.
NotVeryGoodEndGetGAMSModel:
		MsgBox("You may be able to discover the source of the problem by inspecting the .log and .lst files in " & GAMSModelWorkDir & "." & vbCrLf & "Press OK to view this directory.")
		Call New frmGAMSLinkDllProblem().ShowDialog()
		ShowLogFiles(GAMSModelWorkDir)
		GCleanUp()
		frmProgress.DefInstance.CloseWindow()
		Exit Sub
' Used only for GStats error 106; it releases the link, keeps the work files and opens no viewer.
CleanUpGetGAMSModel:
		GCleanUp()
		frmProgress.DefInstance.CloseWindow()
	End Sub
	''' <summary>
	''' Returns -1 with GAMSKEEPPath set, or 0 with it empty when the user cancels the file dialog.
	''' A valid path is cached in GAMSKEEPPath.txt beside the application.
	''' </summary>
	Private Function GetGAMSKEEPPath() As Short
		Dim PathFileNum As Integer

		GAMSKEEPPath = "" 'in case of GO TO END

		' An empty or missing cache file goes straight to validation, which sends the user to the
		' file dialog.
		If Dir(MYPATH & "\GAMSKEEPPath.txt") <> "" Then
			If FileLen(MYPATH & "\GAMSKEEPPath.txt") <> 0 Then
				PathFileNum = FreeFile()
				FileOpen(PathFileNum, MYPATH & "\GAMSKEEPPath.txt", OpenMode.Input)
				GAMSKEEPPath = LineInput(PathFileNum)
				FileClose(PathFileNum)
				' A path Dir cannot parse jumps to ResetControlVarsEnd, which clears the path and
				' re-enters validation.
				On Error GoTo ResetControlVarsEnd
				' Dir returns only the file name, so any folder is accepted as long as the file is
				' named GAMSKEEP.EXE in any letter case.
				If UCase(Dir(GAMSKEEPPath)) = "GAMSKEEP.EXE" Then
					GetGAMSKEEPPath = -1
					Exit Function
				End If
				On Error GoTo 0
			End If
		End If
		GoTo HaveGAMSKEEPPath
CantFindGAMSKEEPPath:
		MsgBox("Please indicate the location of GAMSKEEP.EXE")
		' The dialog repeats through the check at HaveGAMSKEEPPath until the chosen file is named
		' GAMSKEEP.EXE or the dialog is cancelled.
		GAMSKEEPPath = ShowOpenFileDialog("Where is GAMSKEEP.EXE?", "Gamskeep.exe|Gamskeep.exe|executables (*.*)|*.exe")
		If GAMSKEEPPath = "" Then GoTo NoGAMSKEEPPath
HaveGAMSKEEPPath:
		If UCase(Dir(GAMSKEEPPath)) <> "GAMSKEEP.EXE" Then GoTo CantFindGAMSKEEPPath
		PathFileNum = FreeFile()
		'make the txt file
		FileOpen(PathFileNum, VB6.GetPath() & "\GAMSKEEPPath.txt", OpenMode.Output)
		PrintLine(PathFileNum, GAMSKEEPPath)
		FileClose(PathFileNum)
		GetGAMSKEEPPath = -1
		Exit Function
NoGAMSKEEPPath:
		GAMSKEEPPath = ""
		GetGAMSKEEPPath = 0
		Exit Function
ResetControlVarsEnd:
		GAMSKEEPPath = ""
		GoTo HaveGAMSKEEPPath
	End Function
	''' <summary>
	''' Returns -1 with an existing file path, or 0 with an empty string on cancel or a raised
	''' error. A typed name that does not exist reopens the dialog.
	''' </summary>
	Private Function GetFileToOpen(ByRef GAMSFileToOpen As String) As Short
		On Error GoTo GetFileError
CantFindGAMSFileToOpen:
		GAMSFileToOpen = ShowOpenFileDialog("Select a GAMS File to Open", "GAMS Model File (*.gms)|*.gms|All Files (*.*)|*.*")
		If GAMSFileToOpen <> "" Then
			If Dir(GAMSFileToOpen) = "" Then GoTo CantFindGAMSFileToOpen
			' set location of GAMS model to the chosen file
			mvarGAMSModelLocation = GAMSFileToOpen
			GetFileToOpen = -1
		Else
' This label sits inside the Else, so a raised error also ends with an empty path and 0.
GetFileError:
			GAMSFileToOpen = ""
			GetFileToOpen = 0
		End If
	End Function
	''' <summary>
	''' Returns -1 only for an existing directory. Either way it appends the model's base name:
	''' picking D:\runs for C:\m\trnsport.gms yields D:\runs\trnsport, which MakeWorkFiles creates
	''' later.
	''' </summary>
	Private Function GetModelStorageLocation(ByRef ModelStorageLocation As String) As Short
		Dim ModelBrowseMsg As String
		ModelBrowseMsg = "Select a directory to store the model's work files in." & vbCrLf & "To rename a directory, press F2"
CantFindModelStorageLoc:
		ModelStorageLocation = ShowDirectoryDialog(ModelBrowseMsg)
		' Paths of 3 characters or fewer, such as C:\, count as a drive root and reopen the
		' picker.
		If ModelStorageLocation <> "" And Len(ModelStorageLocation) <= 3 Then
			MsgBox("Saving to the root of a drive is not allowed")
			GoTo CantFindModelStorageLoc
		End If
		If ModelStorageLocation = "" Or Dir(ModelStorageLocation, FileAttribute.Directory) = "" Then
			GetModelStorageLocation = 0
		Else
			GetModelStorageLocation = -1
		End If
		' store the work files within a directory with the name of the model.  To guarantee uniqueness.
		ModelStorageLocation = ModelStorageLocation & "\" & GetModelName(mvarGAMSModelLocation)
	End Function
	''' <summary>
	''' Returns SelectedPath whether the user pressed OK or Cancel; callers treat an empty result as
	''' no choice.
	''' </summary>
	Private Function ShowDirectoryDialog(ByRef msg As String) As String
		Dim dlgDirectory As New System.Windows.Forms.FolderBrowserDialog
		dlgDirectory.Description = msg
		dlgDirectory.ShowNewFolderButton = True
		On Error Resume Next
		dlgDirectory.ShowDialog()
		ShowDirectoryDialog = dlgDirectory.SelectedPath
	End Function
	''' <summary>
	''' Declared without a return type, so it returns Object; callers assign the FileName string,
	''' which is empty after Cancel.
	''' </summary>
	Private Function ShowOpenFileDialog(ByVal title As String, ByVal filter As String)
		Dim openDialog As New System.Windows.Forms.OpenFileDialog
		openDialog.Title = title
		openDialog.Filter = filter
		openDialog.ShowDialog()
		ShowOpenFileDialog = openDialog.FileName
	End Function
	''' <summary>
	''' Runs GAMSKEEP on the model inside GAMSModelWorkDir and blocks until the process exits.
	''' Returns -1 on success and 0 when Shell yields no process or an error is raised.
	''' </summary>
	Private Function MakeWorkFiles(ByRef GAMSKEEPPath As String, ByRef GAMSFileToOpen As String) As Short
		Dim ProcessID As Integer
		Dim CallGAMSSTR As String

		On Error GoTo MakeWorkFilesErr
		' Make the directory to store the work files in if required.
		If Dir(GAMSModelWorkDir, FileAttribute.Directory) = "" Then
			MkDir(GAMSModelWorkDir)
		End If
		' Shell starts GAMSKEEP with the current directory as its working directory, so its output
		' lands in the work directory.
		ChDrive(GAMSModelWorkDir)
		ChDir(GAMSModelWorkDir)
		' Every model type is routed to MPECDUMP, with the model path quoted so spaces survive.
		CallGAMSSTR = Chr(34) & GAMSFileToOpen & Chr(34) & " lo=2 nlp=MPECDUMP lp=MPECDUMP mcp=MPECDUMP rmip=MPECDUMP cns=MPECDUMP dnlp=MPECDUMP rminlp=MPECDUMP mpec=MPECDUMP mip=MPECDUMP minlp=MPECDUMP"
		If mvarAllowCustomGAMSKEEPParameters Then
			Dim GAMSKEEPInputBox As String
			' InputBox returns an empty string on Cancel, so both Cancel and a blank entry keep
			' the default parameters.
			GAMSKEEPInputBox = InputBox("Gamskeep.exe will be called with the following paramteres." & vbCrLf & "You can modify the parameters if you wish.", "Custom Parameters", CallGAMSSTR)
			If Trim(GAMSKEEPInputBox) <> "" Then
				CallGAMSSTR = GAMSKEEPInputBox
			End If
		End If
		ProcessID = Shell(Chr(34) & GAMSKEEPPath & Chr(34) & " " & CallGAMSSTR, AppWinStyle.NormalFocus)
		If ProcessID = 0 Then
			MakeWorkFiles = 0
		Else
			frmProgress.DefInstance.BringToFront()
			' Polls with DoEvents so the progress form keeps painting while GAMSKEEP runs.
			Do While IsRunning(ProcessID)
				System.Windows.Forms.Application.DoEvents()
			Loop
			ChDrive(MYPATH)
			ChDir(MYPATH)
			MakeWorkFiles = -1
		End If

		Exit Function
' The return value keeps its default of 0, which StartModelReading reports as a launch failure
' with status 3.
MakeWorkFilesErr:
		MsgBox(Err.Description & " " & Err.Number)
		ChDrive(MYPATH)
		ChDir(MYPATH)
		Exit Function

	End Function
	''' <summary>
	''' Returns -1 when GCleanUp succeeds and otherwise GCleanUp's own error number. The work files
	''' are deleted in both cases, with a prompt first only when AskPermissionToDeleteFiles is True.
	''' </summary>
	Public Function CleanUp(ByRef AskPermissionToDeleteFiles As Boolean) As Short
		Dim ErrString As String
		' Debug logging is switched off before the link is released.
		SetDebugMode(False)
		CleanUp = GCleanUp()
		If CleanUp Then
			' something went wrong.
			GGetLastError(CleanUp, ErrString)
			MsgBox("Problem with GCleanUp call in GAMSLink.dll.  " & Chr(34) & ErrString & Chr(34) & " (" & CleanUp & ")", MsgBoxStyle.Exclamation, "GAMSFileReader")
		Else
			CleanUp = -1
			ModelAlreadyLoaded = False
		End If
		DeleteWorkFiles(GAMSModelWorkDir, AskPermissionToDeleteFiles)
	End Function
	''' <summary>
	''' Complete work files mean a 225a folder containing GAMSCNTR.SCR. A 225a folder without that
	''' file is treated as a failed run and deleted as a side effect of this check.
	''' </summary>
	Private Function OldModelFilesExist(ByRef DirToCheck As String) As Boolean
		If Dir(DirToCheck & "\225a\GAMSCNTR.SCR") <> "" Then
			OldModelFilesExist = True
		Else
			OldModelFilesExist = False
			If Dir(DirToCheck & "\225a", FileAttribute.Directory) <> "" Then
				' 225a directory exists but there is no .SCR file - an error occured and produced a bad .scr file.  Delete all files.
				DeleteWorkFiles(DirToCheck, False)
			End If
		End If
	End Function
	''' <summary>
	''' Removes the model's work files from DirToClean: the 225a directory with its files, and the
	''' .log and .lst files left beside it (Debug.log among them). DirToClean itself stays. When
	''' AskPermission is True the user is asked first, and No keeps everything.
	''' </summary>
	Private Sub DeleteWorkFiles(ByRef DirToClean As String, ByRef AskPermission As Boolean)
		If AskPermission Then
			If MsgBoxResult.No = MsgBox("Delete the model's work files in " & DirToClean & "?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Delete Work Files") Then Exit Sub
		End If
		If Dir(DirToClean & "\225a", FileAttribute.Directory) <> "" Then
			' Kill raises when no file matches, hence the Dir test first; RmDir needs the folder
			' empty.
			If Dir(DirToClean & "\225a\*.*") <> "" Then Kill(DirToClean & "\225a\*.*")
			RmDir(DirToClean & "\225a")
		End If
		' Files directly in DirToClean, including Debug.log, are removed by extension only.
		If Dir(DirToClean & "\*.log") <> "" Then Kill(DirToClean & "\*.log")
		If Dir(DirToClean & "\*.lst") <> "" Then Kill(DirToClean & "\*.lst")
	End Sub
	''' <summary>
	''' Copies the nine counts that GAMSStatsType carries; the other private counts, such as
	''' nRanCon, are not exposed.
	''' </summary>
	Public Function GetStats(ByRef Stats As GAMSStatsType)
		Stats.n_Con = mvarStats.n_Con
		Stats.n_Obj = mvarStats.n_Obj
		Stats.n_Var = mvarStats.n_Var
		Stats.nBinVar = mvarStats.nBinVar
		Stats.nIntVar = mvarStats.nIntVar
		Stats.nNLGenCon = mvarStats.nNLGenCon
		Stats.nNLObj = mvarStats.nNLObj
		Stats.nNZJacobian = mvarStats.nNZJacobian
		Stats.nNZObj = mvarStats.nNZObj
	End Function
	Private Sub IncL(ByRef aLong As Integer)
		aLong += 1
	End Sub
	''' <summary>
	''' Returns -1 on success, 0 when the link reports evaluation errors at Point, 1 when
	''' GGradEval itself fails, and 2 on a raised error. FunctionType uses 0 for objectives and
	''' 1 for constraints, as c_Obj and c_Con do.
	''' </summary>
	Public Function GetGradient(ByVal FunctionNum As Integer, ByVal FunctionType As Integer, ByRef Point() As Double, ByRef Gradient() As Double, ByRef FuncVal As Double) As Short
		Dim ErrString As String
		Dim EvalError As Integer
		On Error GoTo errgradmsg
		' Gradient is the first argument of GGradEval, ahead of the function type and number.
		GetGradient = GGradEval(Gradient, FunctionType, FunctionNum, Point, FuncVal, EvalError)
		' A zero link code with a nonzero evaluation-error count becomes 0, and a clean call
		' becomes -1.
		If GetGradient = 0 Then
			If EvalError = 0 Then
				GetGradient = -1
			Else
				GetGradient = 0
			End If
		Else
			GGetLastError(GetGradient, ErrString)
			MsgBox("Problem with GGradEval call in GAMSLink.dll.  " & Chr(34) & ErrString & Chr(34) & " (" & GetGradient & ")", MsgBoxStyle.Exclamation, "GAMSFileReader")
			GetGradient = 1
		End If
		Exit Function
errgradmsg:
		GetGradient = 2
		MsgBox("GAMSFileReader: Error in GetGradient:  " & Err.Description & ". " & Err.Number)
		' After a raised error, debug logging is switched on so later link calls write to
		' Debug.log.
		SetDebugMode(True)
	End Function
	''' <summary>
	''' Uses the same codes as GetGradient: -1 clean, 0 evaluation errors at Point, 1 GFuncEval
	''' failure, 2 raised error.
	''' </summary>
	Public Function GetFuncVal(ByVal FunctionNum As Integer, ByVal FunctionType As Integer, ByRef Point() As Double, ByRef Answer As Double) As Short
		Dim ErrString As String
		Dim EvalError As Integer
		On Error GoTo errfungetfunc
		GetFuncVal = GFuncEval(FunctionType, FunctionNum, Point, Answer, EvalError)
		' From here on, errors in GGetLastError or MsgBox go to the caller instead of
		' errfungetfunc.
		On Error GoTo 0
		If GetFuncVal = 0 Then
			If EvalError = 0 Then
				GetFuncVal = -1
			Else
				GetFuncVal = 0
			End If
		Else
			GGetLastError(GetFuncVal, ErrString)
			MsgBox("Problem with GFuncEval call in GAMSLink.dll.  " & Chr(34) & ErrString & Chr(34) & " (" & GetFuncVal & ")", MsgBoxStyle.Exclamation, "GAMSFileReader")
			GetFuncVal = 1
		End If
		Exit Function
errfungetfunc:
		GetFuncVal = 2
		MsgBox("Very bad error in call to GFuncEval:  " & Err.Description & ". " & Err.Number)
	End Function
	''' <summary>
	''' Unlike GetFuncVal, success is the raw 0 from GVarLevels, and any failure or raised error
	''' returns 1.
	''' </summary>
	Public Function GetInitPoint(ByRef InitPt() As Double) As Integer
		Dim ErrString As String

		On Error GoTo ErrGetInitPoint
		GetInitPoint = GVarLevels(InitPt)

		If GetInitPoint Then
			' something went wrong.
			GGetLastError(GetInitPoint, ErrString)
			MsgBox("Problem with GVarLevels call in GAMSLink.dll.  " & Chr(34) & ErrString & Chr(34) & " (" & GetInitPoint & ")", MsgBoxStyle.Exclamation, "GAMSFileReader")
			GetInitPoint = 1
			Exit Function
		End If
		Exit Function

ErrGetInitPoint:
		GetInitPoint = 1
		MsgBox("GAMSFileReader: Error in GetInitPoint:  " & Err.Description & ". " & Err.Number)

	End Function
	''' <summary>
	''' Returns -1 when GSetDebug gives 0 or 55, and otherwise GSetDebug's error number after a
	''' message box.
	''' </summary>
	Private Function SetDebugMode(ByRef DebugOn As Boolean) As Short
		Dim ErrString As String
		Dim DebugFileNum As Short
		DebugFileNum = FreeFile()
		If DebugOn Then
			' Opening for Output and closing at once creates or empties Debug.log, so every
			' session's log starts fresh.
			FileOpen(DebugFileNum, GAMSModelWorkDir & "\Debug.log", OpenMode.Output)
			FileClose(DebugFileNum)
			SetDebugMode = GSetDebug(True, GAMSModelWorkDir & "\Debug.Log", False)
		ElseIf Not DebugOn Then
			SetDebugMode = GSetDebug(False, GAMSModelWorkDir & "\Debug.Log", False)
		End If
		If SetDebugMode = 0 Or SetDebugMode = 55 Then
			SetDebugMode = -1
		Else
			GGetLastError(SetDebugMode, ErrString)
			MsgBox("Problem with GSetDebug call in GAMSLink.dll.  " & Chr(34) & ErrString & Chr(34) & " (" & SetDebugMode & ").", MsgBoxStyle.Exclamation, "GAMSFileReader")
		End If
	End Function
	''' <summary>
	''' Returns the cached GVarData values for one variable in a single call instead of five
	''' property reads.
	''' </summary>
	Public Sub GetVarData(ByVal VarNum As Integer, ByRef VarbName As String, ByRef VarbType As Short, ByRef LwrBound As Double, ByRef UprBound As Double, ByRef NumCons As Integer)
		If VarNum >= 0 And VarNum < mvarStats.n_Var Then
			VarbName = mvarVar(VarNum).Name
			VarbType = mvarVar(VarNum).Type
			LwrBound = mvarVar(VarNum).Bound.lwr
			UprBound = mvarVar(VarNum).Bound.upr
			NumCons = mvarVar(VarNum).NumConstraints
		Else
			Err.Raise(-2147220973, , "GAMSFileReader.dll error in GetVarData: " & VarNum & " is not a valid variable number")
		End If
	End Sub
	''' <summary>
	''' FunctionType must be c_Obj or c_Con. The number is then checked against the matching count,
	''' and NumVars is left unchanged when an error is raised.
	''' </summary>
	Public Sub GetNVars(ByVal FunctionNum As Integer, ByVal FunctionType As Short, ByRef NumVars As Integer)
		If FunctionType < c_Obj Or FunctionType > c_Con Then
			Err.Raise(-2147220973, , "GAMSFileReader.dll error in GetNVars: " & FunctionType & " is not a valid function type number")
		End If
		If FunctionType = c_Con Then
			If FunctionNum < 0 Or FunctionNum >= mvarStats.n_Con Then
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in GetNVars: " & FunctionNum & " is not a valid constraint number")
			Else
				NumVars = mvarCon(FunctionNum).NumVars
			End If
		ElseIf FunctionType = c_Obj Then
			If FunctionNum < 0 Or FunctionNum >= mvarStats.n_Obj Then
				Err.Raise(-2147220973, , "GAMSFileReader.dll error in GetNVars: " & FunctionNum & " is not a valid objective number")
			Else
				NumVars = mvarObj(FunctionNum).NumVars
			End If
		End If
	End Sub
	''' <summary>
	''' Returns the cached GRowData results for one constraint.
	''' </summary>
	Public Sub GetConData(ByVal ConNum As Integer, ByRef ConName As String, ByRef ConType As Short, ByRef LwrBound As Double, ByRef UprBound As Double, ByRef VarNum() As Integer, ByRef AlgShape As Short)
		If ConNum < 0 Or ConNum >= mvarStats.n_Con Then
			Err.Raise(-2147220973, , "GAMSFileReader.dll error in GetConData: " & ConNum & " is not a valid constraint number")
		Else
			ConName = mvarCon(ConNum).Name
			ConType = mvarCon(ConNum).BoundType
			LwrBound = mvarCon(ConNum).LwrBound
			UprBound = mvarCon(ConNum).UprBound
			VarNum = VB6.CopyArray(mvarCon(ConNum).VarNum)
			AlgShape = mvarCon(ConNum).AlgShape
		End If
	End Sub
	''' <summary>
	''' ObjSense receives the objective's BoundType; objective bounds are not returned here.
	''' </summary>
	Public Sub GetObjData(ByVal ObjNum As Integer, ByRef ObjName As String, ByRef ObjSense As Short, ByRef VarNum() As Integer, ByRef AlgShape As Short)
		If ObjNum < 0 Or ObjNum >= mvarStats.n_Obj Then
			Err.Raise(-2147220973, , "GAMSFileReader.dll error in GetObjData: " & ObjNum & " is not a valid objective number")
		Else
			ObjName = mvarObj(ObjNum).Name
			ObjSense = mvarObj(ObjNum).BoundType
			VarNum = VB6.CopyArray(mvarObj(ObjNum).VarNum)
			AlgShape = mvarObj(ObjNum).AlgShape
		End If
	End Sub
	''' <summary>
	''' Falls back to launching Explorer on the folder when ShellExecute reports failure.
	''' </summary>
	Private Sub ShowLogFiles(ByRef PathToLogFiles As String)
		If Not OpenLocation(PathToLogFiles) Then Shell("explorer " & Chr(34) & PathToLogFiles & Chr(34))
	End Sub
	Private Function OpenLocation(ByRef ThingToOpen As String) As Boolean
		Dim lRtn As Integer
		' By the ShellExecute convention, values above 32 mean success; otherwise the result keeps
		' its default of False.
		lRtn = ShellExecute(0, "open", ThingToOpen, vbNullString, vbNullString, 1)
		If lRtn > 32 Then OpenLocation = True
	End Function
	''' <summary>
	''' Each component is passed through Dir, which returns its long form, so "C:\PROGRA~1\App"
	''' becomes "C:\Program Files\App". If any component is not found, the result is "". Inputs
	''' of 3 characters or fewer, and paths without a drive letter, are returned unchanged.
	''' </summary>
	Private Function GetLongPathName(ByVal sShortName As String) As String
		Dim sLongName As String
		If Len(sShortName) <= 3 Then
			GetLongPathName = sShortName : Exit Function
		End If
		' A path with no drive letter, such as /home/u/lib, has no short form to rebuild.
		If Mid(sShortName, 2, 1) <> ":" Then
			GetLongPathName = sShortName : Exit Function
		End If
		' The trailing backslash ends the last component too, so the loop handles it like the
		' others.
		sShortName = sShortName & "\"
		Dim sDirName As String
		' The search starts at position 4 to skip the drive root. For C:\PROGRA~1\App\ the
		' backslashes found are at 12 and then 16, so Dir is asked about C:\PROGRA~1 and then
		' C:\PROGRA~1\App.
		Dim iLevel As Short = InStr(4, sShortName, "\")
		Do While iLevel
			sDirName = Dir(Left(sShortName, iLevel - 1), FileAttribute.Directory Or FileAttribute.Hidden Or FileAttribute.System)
			If sDirName = "" Then
				GetLongPathName = ""
				Exit Function
			Else
				sLongName = sLongName & "\" & sDirName
				iLevel = InStr(iLevel + 1, sShortName, "\")
			End If
		Loop
		' The drive letter and colon are kept from the input, and the long components follow.
		GetLongPathName = Left(sShortName, 2) & sLongName
	End Function
	''' <summary>
	''' Strips everything from the last dot: for trnsport.gms the reversed name has its dot at
	''' position 4, and Mid keeps 12 - 4 = 8 characters, giving trnsport. A name without a dot is
	''' returned whole.
	''' </summary>
	Private Function GetModelName(ByRef FileAndPath As String) As String
		Dim ModelName As String
		ModelName = Dir(FileAndPath)
		GetModelName = Mid(ModelName, 1, Len(ModelName) - InStr(StrReverse(ModelName), ".", CompareMethod.Binary))
	End Function
	''' <summary>
	''' The help file is opened by bare name, so the current directory is reset to the application
	''' folder first.
	''' </summary>
	Public Sub ShowHelp()
		ChDrive(MYPATH)
		ChDir(MYPATH)
		OpenLocation("GAMSReaderNETHelp.chm")
	End Sub
	''' <summary>
	''' Releases the three per-item arrays; the counts in mvarStats are left as they were.
	''' </summary>
	Public Function ClearUnnecessaryMemory() As Boolean
		Erase mvarVar
		Erase mvarCon
		Erase mvarObj

	End Function
	''' <summary>
	''' Returns 0 when the directory already exists and 1 for paths of 3 characters or fewer, and in
	''' both cases leaves the default unchanged. Only a longer path that Dir does not find is
	''' stored, in long-path form, returning -1.
	''' </summary>
	Public Function SetDefaultWorkDir(ByRef DefaultWorkDir As String) As Short
		If Dir(DefaultWorkDir, FileAttribute.Directory) <> "" Then
			SetDefaultWorkDir = 0
		Else
			If Len(DefaultWorkDir) <= 3 Then
				SetDefaultWorkDir = 1
			Else
				mvarDefaultWorkDir = GetLongPathName(DefaultWorkDir)
				SetDefaultWorkDir = -1
			End If
		End If
	End Function
End Class
