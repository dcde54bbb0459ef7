Imports System.IO
Imports System.Security.Permissions


Friend Class CallerAssemblyLocator
    ''' <summary>
    ''' Return the first assembly on the call stack that doesn't belong to this library
    ''' </summary>
    ''' <returns>The calling assembly not belonging in this library</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetCallingAssembly() As Reflection.Assembly
        Dim st As StackFrame
        Dim iStackFrame As Integer
        Dim AsmName As String
        Dim MyAsmName As String   'Our library's name

        ' Frame 0 is this function and frame 1 is its caller inside this library, so the walk
        ' starts at 2. If every frame belongs to this library, the walk runs past the top of
        ' the stack, GetMethod yields Nothing, and this throws instead of returning.
        iStackFrame = 2
        If MyAsmName Is Nothing Then
            MyAsmName = Reflection.Assembly.GetExecutingAssembly.GetName.Name
        End If
        Do
            st = New StackFrame(iStackFrame)
            AsmName = st.GetMethod.ReflectedType.Assembly.GetName.Name
            ' Only the simple name is compared. Any other assembly with the same simple name
            ' is treated as part of this library and skipped.
            If AsmName <> MyAsmName Then
                Return st.GetMethod.ReflectedType.Assembly
            End If
            iStackFrame += 1   'for next time
        Loop
    End Function

    ''' <summary>
    ''' Starts from the calling assembly and looks for a license file relative to it.
    ''' At design time the designer's type resolution service is asked for the
    ''' location of the assembly first.
    ''' </summary>
    ''' <param name="LicenseName">The name of the license file, without the .dlsc extension
    ''' </param>
    ''' <returns>Complete path of the discovered license file. If none is found, the path
    ''' beside the folder of this library is returned, or Nothing if that can't be built</returns>
    ''' <remarks></remarks>
    Friend Shared Function LocateLicenseFile(ByVal LicenseName As String) As String
        Dim objMyAssembly As System.Reflection.Assembly
        Dim strPath As String

        'Check the calling assembly relative path
        objMyAssembly = GetCallingAssembly()

        'In design mode, ask the designer for the location of the calling assembly
        If Not (DlsProvider._currentContext Is Nothing) Then
            ' The designer's type resolution service is only reached through the design-time
            ' context. It can give the path of the project's output assembly when Location
            ' would point at a designer copy.
            Dim typeResolver As System.ComponentModel.Design.ITypeResolutionService = DirectCast(DlsProvider._currentContext.GetService(GetType(System.ComponentModel.Design.ITypeResolutionService)), System.ComponentModel.Design.ITypeResolutionService)

            If Not (typeResolver Is Nothing) Then
                strPath = typeResolver.GetPathOfAssembly(objMyAssembly.GetName())
                If strPath <> "" Then
                    ' Uri needs an absolute path or URI, and LocalPath turns a file URI back
                    ' into a plain path. A relative or malformed value throws here.
                    Dim fileUri As New Uri(strPath)
                    ' The assembly file is wrapped as a DirectoryInfo so that Parent gives its
                    ' folder. For example, C:\App\bin\App.exe with name Lic gives
                    ' C:\App\bin\Lic.dlsc.
                    Dim resultPath As New DirectoryInfo(fileUri.LocalPath)
                    ' the license file sits in the folder of the assembly
                    Dim filePathInfo As New FileInfo(resultPath.Parent.FullName + "\" + LicenseName + ".dlsc")
                    If File.Exists(filePathInfo.FullName) Then
                        Return filePathInfo.FullName
                    End If
                End If
            End If
        End If

        'Now try the run-time path
        If objMyAssembly.Location <> "" Then
            ' Location is empty for an assembly loaded from a byte array, so this step is
            ' skipped for such callers.
            strPath = Path.GetDirectoryName(objMyAssembly.Location) + "\" + LicenseName + ".dlsc"  ' should be same as assembly

            Try
                If File.Exists(strPath) Then
                    Return strPath
                End If
            Catch
            End Try
        End If

        ' CodeBase is the URL the assembly was loaded from. It differs from Location when the
        ' assembly was shadow-copied, so the file beside the original is found here.
        If objMyAssembly.CodeBase <> "" Then
            Try
                Dim filePathInfo As FileInfo
                Dim resultPath As DirectoryInfo
                Dim fileUri As New Uri(objMyAssembly.CodeBase)
                resultPath = New DirectoryInfo(fileUri.LocalPath)
                filePathInfo = New FileInfo(resultPath.Parent.FullName + "\" + LicenseName + ".dlsc")
                If File.Exists(filePathInfo.FullName) Then
                    Return filePathInfo.FullName
                End If
            Catch
            End Try
        End If


        'Fall back to the folder of this library
        strPath = System.Reflection.Assembly.GetExecutingAssembly.CodeBase

        Try
            Dim filePathInfo As FileInfo
            Dim resultPath As DirectoryInfo
            Dim fileUri As New Uri(strPath)
            resultPath = New DirectoryInfo(fileUri.LocalPath)
            filePathInfo = New FileInfo(resultPath.Parent.FullName + "\" + LicenseName + ".dlsc")
            ' This path is returned without checking that the file exists. Callers must handle
            ' a missing file themselves.
            Return filePathInfo.FullName
        Catch
        End Try

        ' Reached only if building the Uri or the path threw.
        Return Nothing

    End Function

End Class
