' Stand-in for the process simulator's automation object, which can't be had here: a caller starts
' the host's actions through its methods, and it raises the events that a Document handles.
Option Strict Off
Option Explicit On

Namespace AspenTech.AspenPlus.Happ

    Public Class HappLS
        Public Event OnBeforeCalculate(ByVal IsStep As Boolean, ByRef Cancel As Boolean)
        Public Event OnCalculationCompleted()
        Public Event OnBeforeSave(ByVal FileName As String, ByRef Cancel As Boolean)
        Public Event OnCalculationStopped()

        ''' <summary>Returns False when a handler cancelled the calculation.</summary>
        Public Function Calculate(Optional ByVal IsStep As Boolean = False) As Boolean
            Dim cancel As Boolean = False
            RaiseEvent OnBeforeCalculate(IsStep, cancel)
            If cancel Then Return False
            RaiseEvent OnCalculationCompleted()
            Return True
        End Function

        ''' <summary>Returns False when a handler cancelled the save.</summary>
        Public Function Save(ByVal FileName As String) As Boolean
            Dim cancel As Boolean = False
            RaiseEvent OnBeforeSave(FileName, cancel)
            Return Not cancel
        End Function

        Public Sub StopCalculation()
            RaiseEvent OnCalculationStopped()
        End Sub
    End Class

    ''' <summary>A node of the simulator's data tree.</summary>
    Public Class IHNode
        Private ReadOnly mElements As New Dictionary(Of String, IHNode)

        Public Sub New(ByVal name As String, ByVal application As HappLS)
            Me.Name = name
            Me.Application = application
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Application As HappLS

        Public ReadOnly Property Elements(ByVal name As String) As IHNode
            Get
                Dim element As IHNode = Nothing
                If Not mElements.TryGetValue(name, element) Then
                    element = New IHNode(name, Application)
                    mElements.Add(name, element)
                End If
                Return element
            End Get
        End Property
    End Class

End Namespace
