' Finds the folder of a sections database through a path-registry COM object, and builds a
' filtered list of database names for a set of profile aliases. InitSysN creates that object once
' and configures it with a product, a registry path and a version parsed from a dotted string. It
' keeps the object in the module-level TheSysNClass and TheREPClass, which every later call
' reuses. SectionsDB_GetDataPath asks it for a folder and SectionsDB_GetDataProfPath appends
' "Prof" to that folder. SectionsDB_PrepareFilter4AvailableDBList passes the result to a converter
' and writes the returned database names into RobotSectionsDB's filtered-list fields.
Option Compare Text

Module CommonSectionsDB

	Public TheSysNClass As syspathsLib.ISysn
	Public TheREPClass As syspathsLib.IREP

	Private Sub setVerNo(ByRef ProductverNo As String, ByRef ProductPatchNo As String, ByRef ProductCompilNo As Long, ByRef pv As String)
		Dim od1 As Integer
		Dim od2 As Integer
		Dim os As String

		os = "."

		od1 = InStr(InStr(pv, os, CompareMethod.Text) + 1, pv, os, CompareMethod.Text)
		od2 = InStr(od1 + 1, pv, os, CompareMethod.Text)
		If od2 > 0 Then
			ProductverNo = Left(pv, od1 - 1)
			ProductPatchNo = Mid(pv, od1 + 1, od2 - od1 - 1)
			ProductCompilNo = Val(Mid(pv, od2 + 1, Len(pv) - od2))
		Else
			ProductverNo = "18.03"
			ProductPatchNo = "0"
			ProductCompilNo = 0
		End If
	End Sub

	''' <summary>
	''' Returns at once once the object exists, so the arguments of the first successful call stay
	''' in force for the rest of the module's life. On any error the object is set to Nothing, so
	''' callers can test for failure.
	''' </summary>
	Public Sub InitSysN(ByVal prodEnum As syspathsLib.SYSNProductEnum, ByVal prodRegistryMnemonic As String, ByVal prodVersion As String)
		Dim bs As String, ps As String
		Dim lg As Long
		Dim ds As String

		On Error GoTo errReturn

		If TheSysNClass IsNot Nothing Then
			Exit Sub
		End If

		TheSysNClass = CreateObject("syspathsLib.SysN")
		If TheSysNClass Is Nothing Then
			Exit Sub
		End If

		Call setVerNo(bs, ps, lg, prodVersion)
		' The same string serves as both version arguments of InitProductVersion.
		ds = bs

		TheREPClass = TheSysNClass.REP
		TheREPClass.InitProductByEnum(prodEnum)
		TheREPClass.SetRegistryPath(TheREPClass.CreateProductAppRegPath(bs, prodRegistryMnemonic, ""))
		TheREPClass.InitProductVersion(bs, ds, ps, lg)
		TheREPClass.Init()

		Exit Sub

errReturn:
		TheSysNClass = Nothing
	End Sub

	Public Function SectionsDB_GetDataPath(ByVal prodEnum As syspathsLib.SYSNProductEnum, ByVal prodRegistryMnemonic As String, ByVal prodVersion As String) As String
		Dim FDBPath As String
		Dim ac As Integer   ' Application Code  
		Dim Ans As String

		SectionsDB_GetDataPath = ""

		Call InitSysN(prodEnum, prodRegistryMnemonic, prodVersion)
		If TheSysNClass Is Nothing Then
			Exit Function
		End If

		' Code 'Application General Path'
		ac = 257
		FDBPath = ""

		On Error Resume Next

		' Repert fills FDBPath by reference. Under Resume Next, a failing call leaves it as "",
		' which the length test below turns into an empty result.
		Call TheREPClass.Repert(ac, 19, "1", FDBPath)

		If Len(FDBPath) <= 1 Then
			Exit Function
		End If

		' Drops the last character of the returned folder. A result of one character or less was
		' already rejected, so at least one character remains.
		Ans = Left(FDBPath, Len(FDBPath) - 1)
		SectionsDB_GetDataPath = Ans

		' END OF DB ACCESS
	End Function

	Public Function SectionsDB_GetDataProfPath(ByVal prodEnum As syspathsLib.SYSNProductEnum, ByVal prodRegistryMnemonic As String, ByVal prodVersion As String) As String
		SectionsDB_GetDataProfPath = ""
		Dim DBPath As String
		' The path arrives without its last character, so "Prof" is joined directly onto it.
		DBPath = SectionsDB_GetDataPath(prodEnum, prodRegistryMnemonic, prodVersion)
		If DBPath <> "" Then
			SectionsDB_GetDataProfPath = DBPath & "Prof"
		End If

	End Function

	Public Sub SectionsDB_PrepareFilter4AvailableDBList(ByRef nNames As Integer, ByRef vNames() As String, ByVal prodEnum As syspathsLib.SYSNProductEnum, ByVal prodRegistryMnemonic As String, ByVal prodVersion As String)
		Dim rc As New REX.ContentGenerator.Converters.REXFamilyConverter

		rc.Settings.DatabaseAccess = REX.ContentGenerator.Converters.EDBAccess.DBAccess_Preload
		rc.Settings.MultiSearch = False
		rc.Settings.MultiThread = True
		rc.Settings.ReleaseDBAfterEachAction = True

		Dim DBPath As String
		DBPath = ""
		DBPath = SectionsDB_GetDataProfPath(prodEnum, prodRegistryMnemonic, prodVersion)
		If Len(DBPath) <= 1 Then
			Exit Sub
		End If

		On Error Resume Next

		Dim Names As New System.Collections.Generic.List(Of String)
		Dim nc As Integer
		Dim dbfamList As System.Collections.Generic.List(Of REX.ContentGenerator.Families.REXFamilyType)
		Dim sName As String
		Dim fstruct As REX.ContentGenerator.Families.REXFamilyType
		Dim dblist As System.Collections.Generic.List(Of REX.ContentGenerator.Families.REXDBDescription)
		Dim dbdesc As REX.ContentGenerator.Families.REXDBDescription

		' Only the first nNames entries of vNames are read.
		For nc = 0 To nNames - 1
			Names.Add(vNames(nc))
		Next
		dbfamList = New System.Collections.Generic.List(Of REX.ContentGenerator.Families.REXFamilyType)
		For Each sName In Names

			' An alias with no matching profile family is skipped silently.
			fstruct = rc.GetEmptyFamilyOfAlias(REX.ContentGenerator.Families.EElementType.Element_Family, sName, REX.ContentGenerator.Families.ECategoryType.Category_Profiles)
			If fstruct IsNot Nothing Then
				dbfamList.Add(fstruct)
			End If
		Next
		dblist = rc.GetDBList(dbfamList, DBPath, REX.ContentGenerator.Families.ECategoryType.Category_Profiles)
		' The converter is closed before the result is checked, so it is released on both paths.
		rc.Close()
		If dblist Is Nothing Then
			Exit Sub
		End If

		RobotSectionsDB.nFilteredDB = 0
		RobotSectionsDB.isFilteredDB = True
		' ReDim with dblist.Count gives Count+1 slots, and only the first Count slots are filled.
		ReDim RobotSectionsDB.vFilteredDB(dblist.Count)
		For Each dbdesc In dblist
			nFilteredDB = nFilteredDB + 1
			sName = dbdesc.DBName
			' The check is case-insensitive. It strips a three-letter "pro" or "jst" ending, so
			' "EUROPRO" is stored as "EURO".
			If sName.ToLower.EndsWith("pro") Or sName.ToLower.EndsWith("jst") Then
				sName = Left(sName, Len(sName) - 3)
			End If
			RobotSectionsDB.vFilteredDB(RobotSectionsDB.nFilteredDB - 1) = sName
		Next
	End Sub

End Module
