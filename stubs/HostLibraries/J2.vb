' Stand-in for the host's library J2: only the members that the plug-in calls.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text

Namespace J2

    ''' <summary>The byte that an enum member stands for on the wire.</summary>
    <AttributeUsage(AttributeTargets.Field)>
    Public Class ByteReferenceAttribute
        Inherits Attribute
        Public ReadOnly Property Value As Byte
        Public Sub New(value As Byte)
            Me.Value = value
        End Sub
    End Class

    Public Enum enumASCII As Byte
        <ByteReference(&H3)> ETX = &H3
    End Enum

    Public Module ByteExtensions
        <Extension>
        Public Function GetByteReference(value As [Enum]) As Byte
            Return value.GetType.GetField(value.ToString).GetCustomAttribute(Of ByteReferenceAttribute).Value
        End Function

        ''' <summary>The member's Description attribute, else its name.</summary>
        <Extension>
        Public Function GetDescription(value As [Enum]) As String
            Dim oField As FieldInfo = value.GetType.GetField(value.ToString)
            Dim oDescription As DescriptionAttribute = oField?.GetCustomAttribute(Of DescriptionAttribute)
            Return If(oDescription?.Description, value.ToString)
        End Function

        <Extension>
        Public Function EqualsAny(Of T)(value As T, values As T()) As Boolean
            Return values.Contains(value)
        End Function

        <Extension>
        Public Function Append(bytes As Byte(), more As Byte()) As Byte()
            Return bytes.Concat(more).ToArray
        End Function

        ''' <summary>The bytes in hex, space-separated: "02 32 21".</summary>
        <Extension>
        Public Function ToFriendlyHexString(bytes As Byte(), lLowerCase As Boolean) As String
            Return String.Join(" ", bytes.Select(Function(b) b.ToString(If(lLowerCase, "x2", "X2"))))
        End Function

        <Extension>
        Public Function ToByteArray(text As String, oEncoding As Encoding) As Byte()
            Return oEncoding.GetBytes(text)
        End Function

        <Extension>
        Public Function ToStringUTF8(bytes As Byte()) As String
            Return Encoding.UTF8.GetString(bytes)
        End Function

        <Extension>
        Public Function SplitByLength(text As String, iLength As Integer) As String()
            Return Enumerable.Range(0, (text.Length + iLength - 1) \ iLength).Select(Function(i) text.Substring(i * iLength, Math.Min(iLength, text.Length - i * iLength))).ToArray
        End Function
    End Module

    Public Module J2Errors
        ''' <summary>An error whose message is meant for the user.</summary>
        Public Class myAppException
            Inherits Exception
            Public Sub New(message As String)
                MyBase.New(message)
            End Sub
        End Class

        ''' <summary>The message with those of the inner exceptions, and with lStackTrace the stack.</summary>
        <Extension>
        Public Function GetFullErrorMessage(ex As Exception, lStackTrace As Boolean) As String
            Dim sb As New StringBuilder(ex.Message)
            Dim oInner As Exception = ex.InnerException
            While oInner IsNot Nothing
                sb.Append(" -> ").Append(oInner.Message)
                oInner = oInner.InnerException
            End While
            If lStackTrace Then sb.AppendLine().Append(ex.StackTrace)
            Return sb.ToString
        End Function
    End Module

    Public Class VirtualKey
        Public Enum enumVKey
            VK_SHIFT = &H10
            VK_LCONTROL = &HA2
        End Enum

        ''' <summary>True while the key is held down (read from the keyboard's modifier keys).</summary>
        Public Shared Function KeyState(key As enumVKey) As Boolean
            Return (Control.ModifierKeys And If(key = enumVKey.VK_SHIFT, Keys.Shift, Keys.Control)) <> 0
        End Function
    End Class

    Public Module mod_Caller_Info
        Public Class CallerInfo
            Public Property MethodDetail As String
        End Class

        ''' <summary>The method that calls this one, as Class.Method.</summary>
        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Function GetCurrentMethodInfo() As CallerInfo
            Dim oMethod As MethodBase = New StackFrame(1).GetMethod
            Return New CallerInfo With {.MethodDetail = $"{oMethod.DeclaringType?.Name}.{oMethod.Name}"}
        End Function
    End Module

    Namespace J2Logs
        Public Module modLog
            ''' <summary>Writes the error to standard error.</summary>
            Public Sub LogError(ex As Exception, oSource As Object, iErrorNumber As Integer)
                Console.Error.WriteLine($"Error {iErrorNumber}: {ex.GetFullErrorMessage(False)}")
            End Sub
        End Module
    End Namespace

    Public Module Utility
        Public Property DebugMode As Boolean = False
    End Module

    Public Module Project_Public
        Public Class clsApp
            Public Property UserInfo As New clsUserInfo
        End Class

        Public Class clsUserInfo
            Public Property IsDealer As Boolean = False
        End Class

        ''' <summary>The running host application; the host sets it.</summary>
        Public oApp As clsApp = Nothing
    End Module

End Namespace
