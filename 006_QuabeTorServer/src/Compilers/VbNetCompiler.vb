' Compiles Visual Basic source text into an in-memory library, and converts between values and
' Visual Basic literal text. Compile checks a shared cache keyed by the source text. On a miss it
' goes through CompileAssemblyFromSource, which runs the Roslyn compiler library but takes and
' returns CodeDom parameter and result types. Compile reports errors as parallel message and line
' lists and caches each successful assembly. GetLiteral writes a value as a source expression, and
' GetReturnedLiteral detects code that only returns a constant and hands back that constant.
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic
Imports Microsoft.CodeAnalysis.VisualBasic.Syntax

Namespace Compilers
  Friend Class VbNetCompiler

#Region "Fields"

    ''' <summary>
    ''' Shared by every instance for the life of the process and keyed by the exact source text, so
    ''' sources that differ only in whitespace are compiled and cached separately.
    ''' </summary>
    Private Shared _CachedAssemblies As New Collections.ConcurrentDictionary(Of String, Assembly)

#End Region

#Region "Properties"

    Private Shared ReadOnly Property CachedAssemblies As Collections.ConcurrentDictionary(Of String, Assembly)
      Get
        Return VbNetCompiler._CachedAssemblies
      End Get
    End Property

#End Region

#Region "Functions - Exposed"

    ''' <summary>
    ''' Returns a result wrapping the compiled assembly, or one holding errors; each name in
    ''' pAssemblyNames becomes a reference for the compilation.
    ''' </summary>
    Friend Function Compile(ByVal pCode As String, ByVal ParamArray pAssemblyNames As String()) As VbNetCompilerResult

      Dim vResult As VbNetCompilerResult = Nothing

      'For scenarios in which the same code is called concurrently, multiple calls of CodeDomProvider.CompileAssemblyFromSource, which is called as well in the following using block, can result in a "File in Use Exception", due to concurrent writes to the assembly on disk. To prevent those exceptions, the CachedAssemblies dictionary is used.
      Using VbNetCompiler.CachedAssemblies.CreateLock
        ' A cache hit returns a new result around the same Assembly object without compiling
        ' again.
        If VbNetCompiler.CachedAssemblies.ContainsKey(pCode) Then
          Dim vCachedResult As New VbNetCompilerResult(VbNetCompiler.CachedAssemblies(pCode))
          Return vCachedResult
        End If
      End Using

      Using vCodeDomProvider As CodeDomProvider = CodeDomProvider.CreateProvider("VisualBasic")

        Dim vCompilerParameters As New CompilerParameters
        vCompilerParameters.GenerateInMemory = True
        vCompilerParameters.GenerateExecutable = False

        For Each vAssemblyName In pAssemblyNames
          vCompilerParameters.ReferencedAssemblies.Add(vAssemblyName)
        Next

        Dim vCompilerResults As CompilerResults = CompileAssemblyFromSource(vCompilerParameters, pCode)

        ' Failed compilations are not cached, so the same failing code is compiled again on each
        ' call. Errors and ErrorLineNumbers are filled in step, so index i of both describes one
        ' error, and the line numbers are 1-based.
        If vCompilerResults.Errors.HasErrors = True Then

          vResult = New VbNetCompilerResult
          For Each vCompilerError As CompilerError In vCompilerResults.Errors
            vResult.Errors.Add(vCompilerError.ErrorText)
            vResult.ErrorLineNumbers.Add(vCompilerError.Line)
          Next

          Return vResult

        End If

        Using VbNetCompiler.CachedAssemblies.CreateLock
          ' Checked again because another call may have cached the same code since the first
          ' check; the first stored assembly stays, while this call still returns the assembly it
          ' compiled itself.
          If VbNetCompiler.CachedAssemblies.ContainsKey(pCode) Then
          Else
            VbNetCompiler.CachedAssemblies.Add(pCode, vCompilerResults.CompiledAssembly)
          End If
        End Using

        Return New VbNetCompilerResult(vCompilerResults.CompiledAssembly)

      End Using

    End Function

    ''' <summary>
    ''' Mono has no command-line compiler behind the CodeDom provider of Visual Basic, so the code is
    ''' compiled in memory with the compiler library, with the provider's parameters and results.
    ''' Plain assembly names are looked up in the framework folder and its facades.
    ''' </summary>
    Private Shared Function CompileAssemblyFromSource(pParameters As CompilerParameters, pCode As String) As CompilerResults
      Dim vResults As New CompilerResults(New TempFileCollection)
      ' The core library that defines Object is always the first reference.
      Dim vReferences As New List(Of MetadataReference) From {MetadataReference.CreateFromFile(GetType(Object).Assembly.Location)}
      Dim vFrameworkDirectory = System.Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory()
      For Each vName As String In pParameters.ReferencedAssemblies
        ' Backslashes become the platform separator so that Windows-style paths also resolve on
        ' Unix.
        Dim vPath = vName.Replace("\"c, Path.DirectorySeparatorChar)
        ' When no file exists at that path, the name is matched case-insensitively against the
        ' full file names in the runtime folder and then its Facades subfolder, so it must include
        ' the extension, e.g. "System.Drawing.dll". A name that matches nothing adds no reference.
        If Not File.Exists(vPath) Then vPath = {vFrameworkDirectory, Path.Combine(vFrameworkDirectory, "Facades")}.Where(Function(d) Directory.Exists(d)).SelectMany(Function(d) Directory.GetFiles(d)).FirstOrDefault(Function(f) String.Equals(Path.GetFileName(f), vName, StringComparison.OrdinalIgnoreCase))
        If vPath IsNot Nothing Then vReferences.Add(MetadataReference.CreateFromFile(vPath))
      Next
      ' A GUID in "N" format gives each compilation a unique assembly name; Option Infer is
      ' switched on.
      Dim vCompilation = VisualBasicCompilation.Create("Expression" & Guid.NewGuid.ToString("N"), {VisualBasicSyntaxTree.ParseText(pCode)}, vReferences, New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary, optionInfer:=True))
      Using vStream As New MemoryStream
        Dim vEmitResult = vCompilation.Emit(vStream)
        For Each vDiagnostic In vEmitResult.Diagnostics.Where(Function(d) d.Severity = DiagnosticSeverity.Error)
          Dim vPosition = vDiagnostic.Location.GetLineSpan.StartLinePosition
          vResults.Errors.Add(New CompilerError(String.Empty, vPosition.Line + 1, vPosition.Character + 1, vDiagnostic.Id, vDiagnostic.GetMessage(CultureInfo.InvariantCulture)))
        Next
        ' The assembly is loaded from the emitted bytes only on success; otherwise
        ' CompiledAssembly stays unset.
        If vEmitResult.Success Then vResults.CompiledAssembly = Assembly.Load(vStream.ToArray)
      End Using
      Return vResults
    End Function

    Friend Shared Sub GetReturnedLiteral(ByVal pCode As String, ByRef pMatch As Boolean, ByRef pLiteral As Object)

      Dim vValue As Double = Double.NaN
      Dim vResult As VisualBasicSyntaxNode = Nothing
      Dim vDirectlyUnderResult As VisualBasicSyntaxNode = Nothing
      Dim vChildOfDirectlyUnderResult As VisualBasicSyntaxNode = Nothing
      Dim vCodeStripped As String = String.Empty

      ' Removes every case-sensitive "Return " in the text, not only a leading one, so "Return 5"
      ' becomes "5".
      vCodeStripped = pCode.Replace("Return ", String.Empty)

      ' Comparing in lower case makes "True", "TRUE" and "true" all match.
      If vCodeStripped.ToLower = "false" Then
        pMatch = True
        pLiteral = False
        Return
      End If

      If vCodeStripped.ToLower = "true" Then
        pMatch = True
        pLiteral = True
        Return
      End If

      ' NumberStyles.Any accepts signs, thousands separators and exponents, so "Return 1,000"
      ' yields the Double 1000; whole numbers such as "Return 5" also come back as Double.
      If Double.TryParse(vCodeStripped, NumberStyles.Any, CultureInfo.InvariantCulture, vValue) = True Then
        pMatch = True
        pLiteral = vValue
        Return

      Else

        ' The original text is parsed here. It must hold exactly one node, a Return statement with
        ' an expression, and that expression must be a literal.
        vResult = VisualBasicSyntaxTree.ParseText(pCode).GetRoot

        If vResult.ChildNodes.Count = 1 Then

          vDirectlyUnderResult = vResult.ChildNodes.First

          If vDirectlyUnderResult.Kind = SyntaxKind.ReturnStatement AndAlso vDirectlyUnderResult.ChildNodes.Any Then

            vChildOfDirectlyUnderResult = vDirectlyUnderResult.ChildNodes.First

            Select Case vChildOfDirectlyUnderResult.Kind
              Case SyntaxKind.CharacterLiteralExpression,
                   SyntaxKind.TrueLiteralExpression,
                   SyntaxKind.FalseLiteralExpression,
                   SyntaxKind.NumericLiteralExpression,
                   SyntaxKind.DateLiteralExpression,
                   SyntaxKind.StringLiteralExpression,
                   SyntaxKind.NothingLiteralExpression
                pMatch = True
                ' The token's value is the typed constant, e.g. "Return ""abc""" gives the string
                ' abc and "Return Nothing" gives Nothing with pMatch True.
                pLiteral = DirectCast(vChildOfDirectlyUnderResult, LiteralExpressionSyntax).Token.Value
                Return
            End Select

          End If

        End If

      End If

      ' Any other code, e.g. "Return x + 1", reports no match.
      pMatch = False
      pLiteral = Nothing

    End Sub

    ''' <summary>
    ''' Writes a value as Visual Basic source text, recursing into collections; unsupported types
    ''' throw.
    ''' </summary>
    Friend Shared Function GetLiteral(ByVal pValue As Object) As String

      Dim vType As Type = Nothing
      Dim vValueCasted As Object = Nothing
      Dim vResult As String = String.Empty
      Dim vStringBuilder As StringBuilder = Nothing
      Dim vDelimiter As String = String.Empty

      If pValue Is Nothing Then
        Return "Nothing"
      Else

        ' An enum value is written as its underlying number, e.g. an Integer-based enum value 3
        ' becomes "3I".
        If pValue.GetType.IsEnum = True Then
          vType = pValue.GetType.GetEnumUnderlyingType
          vValueCasted = Convert.ChangeType(pValue, vType)
        Else
          vValueCasted = pValue
          vType = vValueCasted.GetType
        End If

        ' Strings are enumerable as characters, so they are kept out of the collection branch.
        ' Other collections become an Object array of item literals, e.g. an Integer array {1, 2}
        ' gives "New Object() {1I,2I}", and an empty one gives "New Object() {}".
        If TypeOf pValue Is String OrElse TypeOf pValue IsNot IEnumerable Then
        Else

          vStringBuilder = New StringBuilder
          vStringBuilder.Append("New Object() {")

          vDelimiter = String.Empty
          For Each vItem In CType(pValue, IEnumerable)
            vStringBuilder.Append(vDelimiter & GetLiteral(vItem))
            vDelimiter = ","
          Next

          vStringBuilder.Append("}")
          Return vStringBuilder.ToString

        End If

        Select Case vType

          Case GetType(String)
            Using vStringWriter As New StringWriter
              Using vCodeDomProvider As CodeDomProvider = CodeDomProvider.CreateProvider("VisualBasic")
                ' The Visual Basic code generator escapes quotes and control characters in the
                ' string.
                vCodeDomProvider.GenerateCodeFromExpression(New CodePrimitiveExpression(pValue.ToString), vStringWriter, Nothing)
              End Using
              vResult = vStringWriter.ToString
            End Using

          Case GetType(Boolean)
            vResult = vValueCasted.ToString

          Case GetType(Byte)
            vResult = vValueCasted.ToString

          Case GetType(Short)
            vResult = vValueCasted.ToString & "S"

          Case GetType(Integer)
            vResult = vValueCasted.ToString & "I"

          Case GetType(Long)
            vResult = vValueCasted.ToString & "L"

          Case GetType(Single)
            ' "R" keeps every digit needed to read the same value back; the same holds for Double,
            ' and Decimal is written in full.
            vResult = CType(vValueCasted, Single).ToString("R", CultureInfo.InvariantCulture) & "F"

          Case GetType(Double)
            ' The R suffix marks a Double literal, e.g. 0.1 becomes "0.1R".
            vResult = CType(vValueCasted, Double).ToString("R", CultureInfo.InvariantCulture) & "R"

          Case GetType(Decimal)
            vResult = CType(vValueCasted, Decimal).ToString(CultureInfo.InvariantCulture) & "D"

          Case GetType(DateTime)
            With CType(vValueCasted, DateTime)
              ' The value is rebuilt through the constructor down to milliseconds, so Kind and
              ' finer ticks are not kept.
              vResult = "New DateTime(" & .Year.ToString & "I, " & .Month.ToString & "I, " & .Day.ToString & "I, " & .Hour.ToString & "I, " & .Minute.ToString & "I, " & .Second.ToString & "I, " & .Millisecond.ToString & "I)"
            End With

          Case GetType(Guid)
            vResult = "New Guid(""" & vValueCasted.ToString & """)"

          Case GetType(Color)
            With CType(vValueCasted, Color)
              ' Alpha is not written, so the rebuilt color is fully opaque.
              vResult = "Color.FromArgb(" & .R.ToString & ", " & .G.ToString & ", " & .B.ToString & ")"
            End With

          Case Else
            ' Any other type, Char included, throws here.
            Throw New Exception("VbNetCompiler.GetLiteral does not support type '" & pValue.GetType.Name & "'!")

        End Select

      End If

      Return vResult

    End Function

#End Region

  End Class
End Namespace
