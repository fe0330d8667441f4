Imports Microsoft.VisualBasic
Imports System

Public Class DllClass1

    ''' <summary>
    ''' Backing store for prop1; it holds Nothing until a caller assigns prop1.
    ''' </summary>
    Private m_prop1 As String

    Public Property prop1() As String
        Get
            Return m_prop1
        End Get
        Set(ByVal Value As String)
            m_prop1 = Value
        End Set
    End Property
    ''' <summary>
    ''' The value read here is derived from prop1 alone, so changing prop1 is what changes prop2.
    ''' </summary>
    Friend Property prop2() As sampleEnum
        Get
            ' Left unset this is 0, which matches no named sampleEnum value, so callers get 0
            ' unless prop1 equals "hello".
            Dim result As sampleEnum


            ' This uses VB string equality, so an unassigned prop1 (Nothing) compares like an
            ' empty string and never matches "hello".
            If prop1 = "hello" Then
                result = sampleEnum.value2
            End If
            Return result

        End Get
        Set(ByVal Value As sampleEnum)

        End Set
    End Property

    Public Function method1(ByVal x As Integer) As Boolean

    End Function
    Public Function method1(ByVal x As String) As Boolean

    End Function
    Public Function method1(ByVal x() As Integer, ByVal y As String) As Boolean

    End Function

    ''' <summary>
    ''' Exception type nested in DllClass1, referenced from outside as DllClass1.nestedException,
    ''' adding no members beyond Exception.
    ''' </summary>
    <AttributeUsageAttribute(AttributeTargets.Struct, allowMultiple:=True)> Public Class nestedException
        Inherits Exception
    End Class

End Class
