' Compiles VB.NET source text into cached DLLs, and COM type libraries into interop assemblies,
' under a per-user local application data folder, then drives the compiled code through
' reflection. Compile builds an auxiliary source from an embedded resource template, fills its
' tagged sections from the reference list, prepends shared import lines to each user source, and
' reports the first error mapped back to a user file and line. A named mutex held through
' DllManagerLock serializes existence checks, cleanup and compilation; helpers marked as called
' with the lock taken rely on it. CallMain, InitializeDll and TerminateDll invoke static members
' of the generated auxiliary type, and TranslateException maps runtime stack frames back to user
' files using the same injected-line count.
Option Explicit On
Option Strict Off
Option Compare Binary

Imports System.CodeDom.Compiler

Namespace FendaLin.Basic
''' <summary>
''' Notification sink for type library conversion: it ignores every event, and ResolveRef returns
''' Nothing, so it never supplies an existing assembly for a referenced library.
''' </summary>
Friend Class _ConvertSink
    Implements System.Runtime.InteropServices.ITypeLibImporterNotifySink

    Public Sub ReportEvent(ByVal eventKind As System.Runtime.InteropServices.ImporterEventKind, ByVal eventCode As Integer, ByVal eventMsg As String) Implements System.Runtime.InteropServices.ITypeLibImporterNotifySink.ReportEvent

    End Sub
    Public Function ResolveRef(ByVal typeLib As Object) As System.Reflection.Assembly Implements System.Runtime.InteropServices.ITypeLibImporterNotifySink.ResolveRef
        Return Nothing
    End Function
End Class

Friend Module _DynamicDllManager

    ''' <summary>
    ''' The cache name joins the given name, the library GUID without dashes, and the LCID and major
    ''' and minor versions in hex, so version 1.10 contributes "_1_A" and each version and locale
    ''' gets its own file. Conversion runs only when that file is missing, under the mutex, and the
    ''' full path is returned either way.
    ''' </summary>
    Friend Function COMInteropPath(ByVal typelib As System.Runtime.InteropServices.ComTypes.ITypeLib, ByVal name As String) As String
        Dim pTLibAttr As IntPtr = IntPtr.Zero
        ' GetLibAttr hands back unmanaged memory; the struct must be copied out before
        ' ReleaseTLibAttr frees it below.
        typelib.GetLibAttr(pTLibAttr)
        Dim tlibattr As System.Runtime.InteropServices.ComTypes.TYPELIBATTR = System.Runtime.InteropServices.Marshal.PtrToStructure(pTLibAttr, GetType(System.Runtime.InteropServices.ComTypes.TYPELIBATTR))

        Dim dllPath As String = name + "_" + (Replace(tlibattr.guid.ToString(), "-", "")) + "_" + Hex(tlibattr.lcid) + "_" + Hex(tlibattr.wMajorVerNum) + "_" + Hex(tlibattr.wMinorVerNum) + "_TypeLib_Interop40.dll"
        typelib.ReleaseTLibAttr(pTLibAttr)
        Dim haveexisting As Boolean
        Dim dllfullpath As String = GetDllDir() + dllPath

        Using New DllManagerLock(mutex_)
            ' DllExistsImpl also refreshes the last access time, which keeps an interop DLL that
            ' is still used from being deleted by DllCleanup.
            haveexisting = DllExistsImpl(dllfullpath)
            If Not haveexisting Then
                Dim tlHelper As New System.Runtime.InteropServices.TypeLibConverter()
                Dim asm As System.Reflection.Emit.AssemblyBuilder = tlHelper.ConvertTypeLibToAssembly(typelib, dllfullpath, 0, New _ConvertSink, Nothing, Nothing, False)
                asm.Save(dllPath)
            End If
        End Using

        Return dllfullpath
    End Function

    ''' <summary>
    ''' Filled on the first GetDllPath or GetDllDir call and always ending in a backslash, so file
    ''' names are appended directly.
    ''' </summary>
    Private dlldir_ As String

    ''' <summary>
    ''' Starts at the Date default, so the first DllCleanup in each process scans; later scans wait
    ''' seven days. The value is per process, not shared.
    ''' </summary>
    Private lastcleanup_ As Date

    ''' <summary>
    ''' A named mutex is shared with every process opening the same name, not only this process's
    ''' threads; it starts unowned.
    ''' </summary>
    Private ReadOnly mutex_ As New System.Threading.Mutex(False, "FendaLin.Basic.DynamicDllManager.Lock")

    ''' <summary>
    ''' Used in Using blocks. A Mutex is reentrant for its owning thread, so Compile holding the
    ''' lock and then calling DllExists acquires it twice and releases it twice. Release must happen
    ''' on the acquiring thread.
    ''' </summary>
    Public Class DllManagerLock : Implements System.IDisposable

    Private ReadOnly mutex_ As System.Threading.Mutex

    Public Sub New(ByVal mutex As System.Threading.Mutex)
        ' Only a wait that returns True is released in Dispose. A wait on a mutex whose holder
        ' ended without releasing it throws, yet owns it too.
        Try
            ' A timeout of -1 waits without limit.
            If mutex.WaitOne(-1, False) Then
                mutex_ = mutex
            End If
        Catch ex As System.Threading.AbandonedMutexException
            mutex_ = mutex
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mutex_ IsNot Nothing Then mutex_.ReleaseMutex()
    End Sub

    End Class

    ''' <summary>
    ''' Returns Nothing when the DLL already exists or compiles without errors, otherwise one
    ''' message for the first non-warning error. The check, cleanup and build all run under one
    ''' lock, so two processes cannot build the same DLL at once.
    ''' </summary>
    Friend Function Compile(ByVal factory As NetFactory, ByVal DllName As INetDllName, ByVal Sources As String(), ByVal FileNames As String()) As String
        Dim errstr As String = Nothing
        Using New DllManagerLock(mutex_)

        If Not DllExists(DllName) Then
            DllCleanup()

            'dictionary of all injected members and their types
            Dim dictMembers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

            Dim AuxSource As String = ReadFendaLinBasicAuxSource(DllName)

            Dim AuxImports As String = GetTemplate(AuxSource, "Imports")
            Dim AuxExtensions As String = GetTemplate(AuxSource, "Extensions")
            Dim AuxFileNameLookup As String = GetTemplate(AuxSource, "FileNameLookup")

            Dim References As List(Of String) = New List(Of String)
            Dim strExtensions As String = ""
            Dim strFileNameLookup As String = ""
            Dim strImports As String = ""
            ' Each reference line is split on "|": one field is an Imports line copied as is, two
            ' fields are an assembly path plus an optional "{}"-prefixed alias, three fields name
            ' an injected member and its type. Other field counts are ignored.
            Dim lines() As String = Split(DllName.References(), vbCrLf)
            For Each line As String In lines
                If Not String.IsNullOrEmpty(line) Then
                    Dim fields() As String = Split(line, "|")
                    If UBound(fields) = 0 Then
                        strImports = strImports + line + vbCrLf
                    ElseIf UBound(fields) = 1 Then
                        References.Add(fields(0))
                        If Left(fields(1), 2) = "{}" Then
                            ' For path "C:\libs\Foo.dll" and alias "{}Bar" this yields "Imports
                            ' Bar = Foo"; removing four characters assumes a four-character
                            ' extension such as ".dll".
                            Dim parts() As String = Split(fields(0), "\")
                            Dim classname As String = parts(UBound(parts))
                            classname = Left(classname, Len(classname) - 4)
                            AuxImports = AuxImports + "Imports " + Mid(fields(1), 3) + " = " + classname + vbCrLf
                        End If

                    ElseIf UBound(fields) = 2 Then
                        Dim inject As String = fields(1)
                        ' Names compare case-insensitively and the first type wins. The type is
                        ' the first space-separated word, so "Integer = 5" gives Integer, and an
                        ' empty field gives Object.
                        If Not dictMembers.ContainsKey(inject) Then
                            Dim type As String = Split(fields(2), " ", 2)(0)
                            If String.IsNullOrEmpty(type) Then type = "Object"
                            dictMembers.Add(inject, type)
                            strExtensions = strExtensions + ReplaceSymbols(AuxExtensions, inject, type)
                        End If

                    End If
                End If
            Next
            ' Adds a slot for the auxiliary source. ReDim Preserve allocates a new array, so the
            ' caller's array keeps its original strings.
            ReDim Preserve Sources(UBound(Sources) + 1)
            Dim text As String = AuxImports & strImports
            ' Counts CRLFs: text "A" CRLF "B" CRLF splits into three parts, giving 2, the number
            ' of lines each user source is pushed down when the text ends with CRLF.
            Dim InjectedLines As Integer = UBound(Split(text, vbCrLf))
            ' The new last slot is still empty here, so InsertText leaves it alone, and only
            ' indices that have a file name get a lookup entry.
            For i As Integer = 0 To UBound(Sources)
                InsertText(Sources(i), text)
                If i <= UBound(FileNames) Then
                    strFileNameLookup = strFileNameLookup + ReplaceFileNameLookup(AuxFileNameLookup, i, FileNames(i))
                End If
            Next

            AuxSource = Replace(AuxSource, "[InjectCount]", CStr(InjectedLines))
            ' ReplaceTemplate drops both tag lines along with the template body; the alias lines
            ' built above go into the auxiliary source's own imports section.
            AuxSource = ReplaceTemplate(AuxSource, "Imports", AuxImports)
            AuxSource = ReplaceTemplate(AuxSource, "Extensions", strExtensions)
            AuxSource = ReplaceTemplate(AuxSource, "FileNameLookup", strFileNameLookup)
            Sources(UBound(Sources)) = AuxSource

            Dim codeProvider As CodeDomProvider = CodeDomProvider.CreateProvider("VisualBasic")
            Dim cp As CompilerParameters = New CompilerParameters
            cp.Evidence = System.AppDomain.CurrentDomain.Evidence
            cp.GenerateExecutable = False
            cp.OutputAssembly = GetDllPath(DllName)
            cp.GenerateInMemory = False
            cp.TreatWarningsAsErrors = False
            Dim strDebug As String
            If DllName.Debug() Then
                strDebug = "/optimize- /debug+"
            Else
                strDebug = "/optimize+ /debug-"
            End If
            ' The root namespace is LibName, which is why CallDll looks for the auxiliary type
            ' under LibName plus the type name.
            cp.CompilerOptions = strDebug + " /optionexplicit+ /optionstrict- /rootnamespace:" + DllName.LibName()
            ' Err's type lives in the Visual Basic runtime assembly, so its location is always
            ' referenced.
            cp.ReferencedAssemblies.Add(Err.GetType().Assembly.Location)
            For Each n As String In References
                cp.ReferencedAssemblies.Add(n)
            Next

            Dim compilerResults As CompilerResults = codeProvider.CompileAssemblyFromSource(cp, Sources)
            Dim cer As CompilerError = Nothing
            ' Warnings alone leave cer as Nothing and the result as Nothing.
            If compilerResults.Errors.Count > 0 Then
                For Each e As CompilerError In compilerResults.Errors
                    If Not e.IsWarning Then
                        cer = e
                        Exit For
                    End If
                Next
            End If
            If Not cer Is Nothing Then
                Dim f As String = Nothing
                Dim l As Integer = 0
                Dim i As Integer = TranslateFileNameToIndex(cer.FileName)
                If i >= 0 AndAlso i < UBound(Sources) Then
                    f = FileNames(i)
                    If cer.Line > InjectedLines Then
                        l = cer.Line - InjectedLines
                    End If
                End If
                errstr = ":VB.NET:" + DllName.ProjectPath() + ">" & f & "#" & l & ", Col=" & cer.Column & ", Num=" & cer.ErrorNumber & ", Msg=" & cer.ErrorText
            End If
        End If

        End Using

        Return errstr
    End Function

    ''' <summary>
    ''' Deletes cache DLLs not accessed for seven days; files that are in use or otherwise fail to
    ''' delete are skipped silently. Runs only from Compile, before a build.
    ''' </summary>
    Private Sub DllCleanup()
        'CALLED WITH LOCK ALREADY TAKEN
        Dim cutoff As Date = DateAdd(DateInterval.Day, -7, Now)
        If lastcleanup_ <= cutoff Then
            lastcleanup_ = Now
            For Each Name As String In System.IO.Directory.GetFiles(GetDllDir(), "*.dll")
                Try
                    If System.IO.File.GetLastAccessTime(Name) < cutoff Then Kill(Name)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Nothing gives False without locking; otherwise takes the lock itself, so callers need not
    ''' hold it.
    ''' </summary>
    Friend Function DllExists(ByVal DllName As INetDllName) As Boolean
        If DllName Is Nothing Then Return False
        Dim returned As Boolean = False
        Using New DllManagerLock(mutex_)
            returned = DllExistsImpl(GetDllPath(DllName))
        End Using
        Return returned
    End Function

    ''' <summary>
    ''' Returns True whenever the file exists, even if touching the access time fails.
    ''' </summary>
    Private Function DllExistsImpl(ByVal path As String) As Boolean
        'CALLED WITH LOCK ALREADY TAKEN
        Dim returned As Boolean = False
        If System.IO.File.Exists(path) Then
            Try
                returned = True
                System.IO.File.SetLastAccessTime(path, Now)
            Catch ex As Exception
            End Try
        End If
        Return returned
    End Function

    ''' <summary>
    ''' Not synchronized, but concurrent first calls compute the same value. A failed directory
    ''' creation is swallowed, so later file writes are where it surfaces.
    ''' </summary>
    Friend Function GetDllDir() As String
        If dlldir_ Is Nothing Then
            Dim sUserDataDirectory As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            If String.IsNullOrEmpty(sUserDataDirectory) Then
                'ClickOnce
                sUserDataDirectory = CStr(System.AppDomain.CurrentDomain.GetData("DataDirectory"))
            End If
            dlldir_ = sUserDataDirectory + "\FendaLin Basic\DynamicDll\"
            If Not IO.Directory.Exists(dlldir_) Then
                Try
                    IO.Directory.CreateDirectory(dlldir_)
                Catch ex As Exception
                End Try
            End If
        End If
        Return dlldir_
    End Function

    Friend Function GetDllPath(ByVal DllName As INetDllName) As String
        Return GetDllDir() + DllName.DllName() + ".dll"
    End Function

    ''' <summary>
    ''' Binds a public static method by name, ignoring case, on the auxiliary type in the LibName
    ''' namespace; returns Nothing when that type is absent. Exceptions thrown by the target arrive
    ''' wrapped by Invoke.
    ''' </summary>
    Friend Function CallDll(ByVal LibName As String, ByVal assemb As System.Reflection.Assembly, ByVal name As String, ByVal args As Object()) As Object
        Dim flags As System.Reflection.BindingFlags = System.Reflection.BindingFlags.InvokeMethod Or _
            System.Reflection.BindingFlags.IgnoreCase Or _
            System.Reflection.BindingFlags.Public Or _
            System.Reflection.BindingFlags.Static
        Dim typ As Type = assemb.GetType(LibName + ".__zFendaLinBasicAux")
        If typ Is Nothing Then Return Nothing
        Return typ.GetMethod(name, flags).Invoke(Nothing, args)
    End Function

    Friend Function CallDll(ByVal DllName As INetDllName, ByVal assemb As System.Reflection.Assembly, ByVal name As String, ByVal args As Object()) As Object
        Return CallDll(DllName.LibName(), assemb, name, args)
    End Function

    Friend Sub TerminateDll(ByVal DllName As INetDllName, ByVal assemb As System.Reflection.Assembly)
        CallDll(DllName, assemb, "__zTerminate", New Object() {DllName.CodeId()})
    End Sub

    ''' <summary>
    ''' Returns Nothing on success. On failure, walks the inner exception's frames and returns the
    ''' first one TranslateException maps to user code, else "(HRESULT) message". The Debug flag
    ''' decides whether file and line data are captured.
    ''' </summary>
    Friend Function CallMain(ByVal DllName As INetDllName, ByVal Command As String, _
            ByVal assemb As System.Reflection.Assembly) As String
        Try
            CallDll(DllName, assemb, "__zCallMain", New Object() {DllName.CodeId(), Command})
        Catch ex As System.Exception
            ex = ex.InnerException  'strip exception from invoke
            Dim thisframe As System.Diagnostics.StackFrame
            Dim trace As New System.Diagnostics.StackTrace(ex, DllName.Debug())
            For Each thisframe In trace.GetFrames()
                Dim x As String = TranslateException(DllName, thisframe, ex)
                If x IsNot Nothing Then
                    Return x
                End If
            Next
            Return "(" + CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)) + ") " + ex.Message
        End Try
        Return Nothing
    End Function

    Friend Sub InitializeDll(ByVal DllName As INetDllName, ByVal assemb As System.Reflection.Assembly, ByVal comcallback As ComCallbackImpl)
        CallDll(DllName, assemb, "__zInitialize", New Object() {DllName.CodeId(), comcallback})
    End Sub

    ''' <summary>
    ''' The body sits between two "[tag]" CRLF markers: "a[X]" CRLF "body[X]" CRLF "c" splits into
    ''' "a", "body", "c", and index 1 is returned. A missing tag makes index 1 out of range.
    ''' </summary>
    Private Function GetTemplate(ByVal s As String, ByVal tag As String) As String
        Return Split(s, "[" + tag + "]" + vbCrLf, 3)(1)
    End Function
    ''' <summary>
    ''' Joining with no separator yields "a" &amp; value &amp; "c", so both tag lines disappear.
    ''' </summary>
    Private Function ReplaceTemplate(ByVal s As String, ByVal tag As String, ByVal value As String) As String
        Dim a() As String = Split(s, "[" + tag + "]" + vbCrLf, 3)
        a(1) = value
        Return Join(a, "")
    End Function

    ''' <summary>
    ''' Prepends text to the first line that is not blank, an apostrophe comment, an Option
    ''' statement or REM, so Option statements stay ahead of the injected Imports. The first word is
    ''' compared uppercased with tabs as spaces. With no such line, s is unchanged.
    ''' </summary>
    Private Sub InsertText(ByRef s As String, ByRef text As String)
        Dim a() As String = Split(s, vbCrLf)
        Dim pos As Integer = 0
        For Each l As String In a
            pos = pos + 1
            Dim b() As String = Split(Replace(UCase(Trim(l)), vbTab, " "), " ", 2)
            If Len(b(0)) > 0 Then
                If Left(b(0), 1) <> Chr(39) Then
                    Select Case b(0)
                        Case "OPTION", "REM"
                        Case Else
                            a(pos - 1) = text & a(pos - 1)
                            s = Join(a, vbCrLf)
                            Return
                    End Select
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' A leading "." is stripped from the entry point, and an empty one becomes a Throw statement,
    ''' so running a non-executable project fails at run time instead of at compile time.
    ''' </summary>
    Private Function ReadFendaLinBasicAuxSource(ByVal DllName As INetDllName) As String
        Dim s As String
        Dim EntryPoint As String = DllName.EntryPoint()
        If Left(EntryPoint, 1) = "." Then
            EntryPoint = Mid(EntryPoint, 2)
        End If
        If EntryPoint = "" Then
            EntryPoint = "Throw New Exception(""Not an executable project"")"
        End If

        Using stream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("FendaLin.Basic.__zFendaLinBasicAux.txt")
            s = New System.IO.StreamReader(stream).ReadToEnd()
            s = Replace(s, "[Project]", DllName.LibName())
            s = Replace(s, "[CompileId]", DllName.CompileId())
            s = Replace(s, "[ProjectPath]", DllName.ProjectPath())
            s = Replace(s, "[MacroDir]", System.IO.Path.GetDirectoryName(DllName.ProjectPath()))
            s = Replace(s, "[EntryPoint]", EntryPoint)
        End Using
        Return s
    End Function
    Private Function ReplaceFileNameLookup(ByVal s As String, ByVal Index As Integer, ByVal FileName As String) As String
        s = Replace(s, "[Index]", CStr(Index))
        s = Replace(s, "[FileName]", FileName)
        Return s
    End Function

    ''' <summary>
    ''' A "!" prefix marks the member for WithEvents: "!Button" gives keyword WithEvents and type
    ''' Button; without it the placeholder gets no keyword.
    ''' </summary>
    Private Function ReplaceSymbols(ByVal s As String, ByVal Name As String, ByVal Type As String) As String
        Dim WithEvents_ As String = Nothing
        If Left(Type, 1) = "!" Then
            WithEvents_ = "WithEvents"
            Type = Mid(Type, 2)
        End If
        s = Replace(s, "[Name]", Name)
        s = Replace(s, "[WithEvents]", WithEvents_)
        s = Replace(s, "[Type]", Type)
        Return s
    End Function

    ''' <summary>
    ''' The frame's assembly name before the first "-" is used as the namespace for the auxiliary
    ''' type. If __zIsMyCodeUnit is False or the call fails, Nothing tells CallMain to try the next
    ''' frame.
    ''' </summary>
    Friend Function TranslateException(ByVal DllName As INetDllName, ByVal sf As System.Diagnostics.StackFrame, ByVal excep As System.Exception) As String
        ' Mono gives its runtime wrapper frames no method; like other assemblies' frames, skipped.
        If sf.GetMethod() Is Nothing Then Return Nothing
        Dim assemb As System.Reflection.Assembly = sf.GetMethod().Module.Assembly
        Dim s() As String = Split(assemb.FullName, "-", 2)
        Try
            If Not CBool(CallDll(s(0), assemb, "__zIsMyCodeUnit", New Object() {DllName.CodeId()})) Then
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        Dim FileLineNumber As Integer = sf.GetFileLineNumber()
        Dim FileName As String = Nothing
        Dim ProcName As String = sf.GetFileName()
        Dim SourceIndex As Integer = TranslateFileNameToIndex(sf.GetFileName())
        ' For a parsed source index, the line is shifted back by the injected count and names are
        ' read from the auxiliary type; failures keep the raw frame values.
        If SourceIndex <> -1 Then
            Try
                FileLineNumber = FileLineNumber - CInt(CallDll(DllName, assemb, "__zGetInjectCount", Nothing))
                FileName = CStr(CallDll(DllName, assemb, "__zGetFileName", New Object() {-1}))
                ProcName = CStr(CallDll(DllName, assemb, "__zGetFileName", New Object() {SourceIndex}))
            Catch ex As Exception
            End Try
        End If
        ' Without a file name, which happens when no debug data was captured, the frame is not
        ' reported.
        If Not String.IsNullOrEmpty(ProcName) Then
            Return "(" + CStr(Runtime.InteropServices.Marshal.GetHRForException(excep)) + ") " & excep.Message + vbCrLf + _
                    "[" + FileName + ">" + ProcName + "#" + CStr(FileLineNumber) + "]" + " ???"
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the number between the last two dots: "abc.2.vb" gives 2, while "abc.vb" or a
    ''' non-numeric middle part gives -1.
    ''' </summary>
    Private Function TranslateFileNameToIndex(ByVal FileName As String) As Integer
        Dim i As Integer = InStrRev(FileName, ".")
        If i > 0 Then
            Dim j As Integer = InStrRev(FileName, ".", i - 1)
            If j > 0 Then
                Try
                    Return CInt(Mid(FileName, j + 1, i - j - 1))
                Catch
                End Try
            End If
        End If
        Return -1
    End Function

End Module
End Namespace
