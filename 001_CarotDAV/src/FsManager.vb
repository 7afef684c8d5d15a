' Finds connection-setting types by reflection and keeps them in shared static registries, so the
' rest of the program can list them, build a setting from a URI and look up a default icon. LoadFs
' is the only writer. For each type that passes its filter it records the type, its TypeName, the
' location of its assembly, and optionally its TryCreate and GetDefaultFavicon methods. Every
' other member only reads these registries, so it returns empty results or the
' ConnectionSettingBase fallbacks until LoadFs has run. The registries are plain lists and
' dictionaries with no locking.
Option Strict On
Option Explicit On

Imports System.IO
Imports Valrador.Fs

Public NotInheritable Class FsManager
    ''' <summary>
    ''' The private constructor prevents instances; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property FsTypes() As Type()
        Get
            ' ToArray hands out a copy, so callers cannot change the registry through it.
            Return pFsTypeList.ToArray()
        End Get
    End Property
    ''' <summary>
    ''' Scans in two passes: first the referenced assemblies named "Valrador.Fs.", then every .dll in the
    ''' entry assembly's folder. A type qualifies if it is a public, non-abstract class derived from
    ''' ConnectionSettingBase with a public static String TypeName that returns a non-null value.
    ''' </summary>
    Public Shared Sub LoadFs()
        ' The folder is that of the entry assembly, and the *.dll list is taken once, before
        ' either pass runs.
        Dim startupdir As String = Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly().Location)
        Dim files As String() = System.IO.Directory.GetFiles(startupdir, "*.dll")
        Dim t As Type = GetType(Valrador.Fs.ConnectionSettingBase)
        Dim exef As Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        ' An empty index-parameter list makes GetProperty match only a non-indexed TypeName
        ' property.
        Dim emp As Type() = New Type() {}
        Dim tryc As System.Reflection.MethodInfo
        ' An empty parameter list makes GetMethod match only a parameterless GetDefaultFavicon.
        Dim empargs As Type() = New Type() {}
        ' The second parameter is ByRef, so its type must be the by-ref type; with plain
        ' ConnectionSettingBase, GetMethod would not find TryCreate(Uri, ByRef
        ' ConnectionSettingBase).
        Dim pargs As Type() = New Type() {GetType(System.Uri), GetType(ConnectionSettingBase).MakeByRefType()}
        Dim icont As Type = GetType(System.Drawing.Icon)
        Dim getdi As System.Reflection.MethodInfo
        Dim basa As System.Reflection.Assembly = Reflection.Assembly.GetAssembly(GetType(Valrador.Fs.FsBase))
        ' GetDefaultFaviconPath returns this path for types that have no GetDefaultFavicon of
        ' their own.
        pFsBaseDllPath = basa.Location


        For Each asmn As System.Reflection.AssemblyName In exef.GetReferencedAssemblies()
            ' Any exception, such as a load failure, a ReflectionTypeLoadException from GetTypes
            ' or a throwing TypeName getter, abandons the rest of this assembly. Types it
            ' registered before the throw stay registered.
            Try
                ' The ordinal match is case-sensitive and tests the start of the full assembly
                ' name.
                If asmn.FullName.StartsWith("Valrador.Fs.", System.StringComparison.Ordinal) = False Then
                    Continue For
                End If
                Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.Load(asmn)
                For Each ty As System.Type In asm.GetTypes()
                    If ty.IsClass = False Then
                        Continue For
                    End If
                    If ty.IsPublic = False Then
                        Continue For
                    End If
                    If ty.IsAbstract Then
                        Continue For
                    End If
                    If ty.IsSubclassOf(t) = False Then
                        Continue For
                    End If
                    Dim Pr As Reflection.PropertyInfo = ty.GetProperty("TypeName", System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public, Nothing, GetType(System.String), emp, Nothing)
                    If Pr Is Nothing Then
                        Continue For
                    End If
                    ' This calls the static getter; a Nothing result leaves the type out.
                    Dim tc As String = DirectCast(Pr.GetValue(Nothing, Nothing), String)
                    If tc Is Nothing Then
                        Continue For
                    End If
                    ' A type already registered, for example by an earlier pass or an earlier
                    ' LoadFs call, is skipped. This also keeps the Dictionary.Add calls below from
                    ' throwing on a duplicate key.
                    If pFsTypeList.Contains(ty) Then
                        Continue For
                    End If
                    pFsTypeList.Add(ty)
                    pFsTypeDllNameDic.Add(ty, asm.Location)
                    Dim namepair As TypeNamePair
                    namepair.Type = ty
                    namepair.Name = tc
                    pFsNameTypeList.Add(namepair)
                    ' Only a TryCreate that returns Boolean is kept. The list order is discovery
                    ' order, and that order decides which type wins in TryCreate.
                    tryc = ty.GetMethod("TryCreate", System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public, Nothing, pargs, Nothing)
                    If tryc Is Nothing = False Then
                        If tryc.ReturnType Is GetType(System.Boolean) Then
                            pTryCreateMethodInfos.Add(tryc)
                        End If
                    End If
                    getdi = ty.GetMethod("GetDefaultFavicon", System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public, Nothing, empargs, Nothing)
                    If getdi Is Nothing = False Then
                        If getdi.ReturnType Is icont Then
                            pGetDefaultFaviconMethodInfos.Add(ty, getdi)
                        End If
                    End If
                Next
            Catch ex As Exception

            End Try
        Next

        ' The second pass applies the same filter to every DLL in the startup folder. Files that
        ' are not .NET assemblies throw in LoadFrom and are skipped by the Catch.
        For Each dllpath As String In files
            Try
                Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(dllpath)
                For Each ty As System.Type In asm.GetTypes()
                    If ty.IsClass = False Then
                        Continue For
                    End If
                    If ty.IsPublic = False Then
                        Continue For
                    End If
                    If ty.IsAbstract Then
                        Continue For
                    End If
                    If ty.IsSubclassOf(t) = False Then
                        Continue For
                    End If
                    Dim Pr As Reflection.PropertyInfo = ty.GetProperty("TypeName", System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public, Nothing, GetType(System.String), emp, Nothing)
                    If Pr Is Nothing Then
                        Continue For
                    End If
                    Dim tc As String = DirectCast(Pr.GetValue(Nothing, Nothing), String)
                    If tc Is Nothing Then
                        Continue For
                    End If
                    If pFsTypeList.Contains(ty) Then
                        Continue For
                    End If
                    pFsTypeList.Add(ty)
                    pFsTypeDllNameDic.Add(ty, asm.Location)
                    Dim namepair As TypeNamePair
                    namepair.Type = ty
                    namepair.Name = tc
                    pFsNameTypeList.Add(namepair)

                    tryc = ty.GetMethod("TryCreate", System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public, Nothing, pargs, Nothing)
                    If tryc Is Nothing = False Then
                        If tryc.ReturnType Is GetType(System.Boolean) Then
                            pTryCreateMethodInfos.Add(tryc)
                        End If
                    End If
                    getdi = ty.GetMethod("GetDefaultFavicon", System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public, Nothing, empargs, Nothing)
                    If getdi Is Nothing = False Then
                        If getdi.ReturnType Is icont Then
                            pGetDefaultFaviconMethodInfos.Add(ty, getdi)
                        End If
                    End If
                Next
            Catch ex As Exception

            End Try
        Next
    End Sub

    Public Shared Function GetFsNameAndType() As TypeNamePair()
        Return pFsNameTypeList.ToArray()
    End Function

    ''' <summary>
    ''' Each registered TryCreate is tried in discovery order, so types from referenced assemblies
    ''' come before folder-only ones. The first one that returns True wins, and Invoke writes its
    ''' ByRef result back into args(1). A new args array per attempt keeps an out value from a
    ''' failed attempt from leaking. When every attempt fails, c is left as it was.
    ''' </summary>
    Public Shared Function TryCreate(ByVal target As Uri, ByRef c As ConnectionSettingBase) As Boolean
        Dim i As Integer
        For i = 0 To pTryCreateMethodInfos.Count - 1
            Dim args As Object() = {target, Nothing}
            If DirectCast(pTryCreateMethodInfos(i).Invoke(Nothing, args), Boolean) Then
                c = DirectCast(args(1), Valrador.Fs.ConnectionSettingBase)
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Types with no registered GetDefaultFavicon, unregistered types among them, get the base
    ''' class icon.
    ''' </summary>
    Public Shared Function GetDefaultFavicon(ByVal type As Type) As System.Drawing.Icon
        If pGetDefaultFaviconMethodInfos.ContainsKey(type) Then
            Return DirectCast(pGetDefaultFaviconMethodInfos(type).Invoke(Nothing, Nothing), System.Drawing.Icon)
        End If

        Return ConnectionSettingBase.GetDefaultFavicon
    End Function
    Public Shared Function GetDefaultFaviconPath(ByVal type As Type) As String
        If pGetDefaultFaviconMethodInfos.ContainsKey(type) Then
            ' The lookup tests the favicon dictionary, not the DLL dictionary, so the answer
            ' matches the icon source GetDefaultFavicon uses. Path.Combine returns the second
            ' argument unchanged when it is rooted, as a full assembly location is.
            Return System.IO.Path.Combine(Application.StartupPath, pFsTypeDllNameDic(type))
        End If
        Return pFsBaseDllPath
    End Function

    ''' <summary>
    ''' Pairs a registered type with the TypeName it reported. As a structure, it needs no New
    ''' before its fields are set.
    ''' </summary>
    Public Structure TypeNamePair
        Public Type As Type
        Public Name As String
    End Structure

    Private Shared pFsBaseDllPath As String
    ''' <summary>
    ''' Holds types in discovery order; GetFsNameAndType lists them in the same order.
    ''' </summary>
    Private Shared pFsTypeList As New List(Of Type)
    Private Shared pFsNameTypeList As New List(Of TypeNamePair)
    Private Shared pFsTypeDllNameDic As New Dictionary(Of Type, String)
    Private Shared pTryCreateMethodInfos As New List(Of System.Reflection.MethodInfo)
    Private Shared pGetDefaultFaviconMethodInfos As New Dictionary(Of Type, System.Reflection.MethodInfo)
End Class
