Imports Microsoft.VisualBasic

Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.basemodel


Namespace basemodel
    ''' <summary>
    ''' The class provides methods to solve an expression with a single solving parameter.
    ''' <para>assumption: the set of numbers that will to be iterated (i.e. water corrosion rate)
    ''' is increasing or decreasing. </para>
    ''' </summary>
    <Serializable()> _
    Public Class Solver

        Public Enum SolutionMethods
            Bisection
            Iteration
            Newton
        End Enum

        Private m_Function As Solvable
        Private m_SolvingMethod As SolutionMethods = SolutionMethods.Bisection
        Private m_lowbound As Double = 0.001
        ''' <summary>
        ''' By default the search covers 0.001 to 100, with at most 200 halvings, until the bracket
        ''' is narrower than 1e-6.
        ''' </summary>
        Private m_upbound As Double = 100
        Private m_iterationsmax As Integer = 200
        Private m_tolerance As Double = 0.000001
        Private m_isConverge As Boolean = False
        Private m_NofIterations As Integer
        Private m_NofSolutions As Integer

        ' These variables hold the interval bounds, used in multiple solutions mode
        Private m_lowInterval() As Double
        Private m_highInterval() As Double
        Private m_NofMaxSolutions As Integer = Integer.MaxValue ' big enough

        ' By default, m_NofMaxSolutions is initialized to the 
        ' maximum allowed value and changed externally through NofMaxSolutions.
        ' Example, the pipecorrosionrate starts and ends in the same value of 0 Pa. Thus a concave
        ' shape appears indicating 2 minimum values are also solution. Therefore, the most likely
        ' case should have no more solution. External method using this one should set the m_NofMaxSolutions
        ' to 1. This applied to all other cases has an ascending or descending shape 
        Public Sub New()
        End Sub

        Public Sub New(ByVal mf As Solvable)
            m_Function = mf
        End Sub

        ''' <summary>
        ''' These properties are typed Object, but the assigned value is converted to the field's
        ''' type on set. A value that cannot convert throws at assignment.
        ''' </summary>
        Public Property NofMaxSolutions() As Object
            Get
                Return m_NofMaxSolutions
            End Get
            Set(ByVal value As Object)
                m_NofMaxSolutions = value
            End Set
        End Property

        Public Property upbound() As Object
            Get
                Return m_upbound
            End Get
            Set(ByVal value As Object)
                m_upbound = value
            End Set
        End Property

        Public Property iterationsmax() As Object
            Get
                Return m_iterationsmax
            End Get
            Set(ByVal value As Object)
                m_iterationsmax = value
            End Set
        End Property

        Public Property lowbound() As Object
            Get
                Return m_lowbound
            End Get
            Set(ByVal value As Object)
                m_lowbound = value
            End Set
        End Property

        Public Property tolerance() As Object
            Get
                Return m_tolerance
            End Get
            Set(ByVal value As Object)
                m_tolerance = value
            End Set
        End Property

        Public Sub setFunction(ByVal mf As Solvable)
            m_Function = mf
        End Sub

        Public Function isConverge() As Boolean
            Return m_isConverge
        End Function


        ''' <summary>
        ''' Integer.MaxValue signals that the last bisection did not converge.
        ''' </summary>
        Public Function getNofIterations() As Integer
            If m_isConverge Then
                Return m_NofIterations
            Else
                Return Integer.MaxValue
            End If
        End Function

        Public Sub setSolutionMethod(ByVal sm As SolutionMethods)
            m_SolvingMethod = sm
        End Sub


        ''' <summary>
        ''' Solves a single solution expression.
        ''' </summary>
        ''' <returns>The value of the solving parameter</returns>
        Public Function getSingleSolution() As Double
            Return getSingleSolution("")
        End Function

        Public Function getSingleSolution(ByVal p() As Double) As Double
            Return getSingleSolution(p, "")
        End Function

        Public Function getSingleSolution(ByVal inputName As String) As Double
            ' When the caller gives no parameters, a one-element array holding 0 is passed.
            Dim p(0) As Double
            Return getSingleSolution(p, inputName)
        End Function

        ''' <summary>
        ''' Solves single solution expression.
        ''' </summary>
        ''' <param name="p">Denotes the set of parameter ids set in the expression.</param>
        ''' <param name="inputName">Denotes input parameter name.</param>
        Public Function getSingleSolution(ByVal p() As Double, ByVal inputName As String) As Double
            If m_SolvingMethod = SolutionMethods.Bisection Then
                Return getSingleSolutionBisection(p, inputName, m_lowbound, m_upbound)
            Else

            End If
        End Function


        ' Getting multiple solutions applying bisection method
        Public Function getMultipleSolutions(ByVal p() As Double, ByVal inputName As String) As Double()

            Dim result As Integer 'find Number of solutions 

            'can findNumberOfSolutions once and use it for both graphing and calculating key depth

            result = findNumberofSolutions(p, inputName)

            ' findNumberofSolutions must run first, because it fills the interval arrays. The
            ' result holds m_NofSolutions + 1 entries filled from index 1, so index 0 stays 0,
            ' matching the interval arrays whose slot 0 is unused.
            Dim SolutionsList(m_NofSolutions) As Double

            'used for set of solutions
            If m_SolvingMethod = SolutionMethods.Bisection Then
                For i As Integer = 1 To m_NofSolutions
                    SolutionsList(i) = getSingleSolutionBisection(p, inputName, m_lowInterval(i), m_highInterval(i))
                Next
            Else

            End If

            Return SolutionsList

        End Function

        Public Function getMultipleSolutions() As Double()
            Return getMultipleSolutions("")
        End Function

        Public Function getMultipleSolutions(ByVal p() As Double) As Double()
            Return getMultipleSolutions(p, "")
        End Function

        Public Function getMultipleSolutions(ByVal inputName As String) As Double()
            Dim p(0) As Double
            Return getMultipleSolutions(p, inputName)
        End Function

        ''' <summary>
        ''' Scans from lowbound to upbound in fixed steps of 0.001 and records every step where f
        ''' changes sign or touches zero. With the defaults of 0.001 to 100 that is about 100,000
        ''' steps, two function calls each.
        ''' </summary>
        Public Function findNumberofSolutions(ByVal p() As Double, ByVal inputName As String) As Integer
            m_NofSolutions = 0
            ReDim m_lowInterval(0) : ReDim m_highInterval(0)

            Dim x_first As Double
            Dim x_second As Double
            Dim fvaluex_first As Double
            Dim fvaluex_second As Double
            Dim tolerance As Double = 0.001
            'search each incremental interval for changing sign
            x_first = m_lowbound
            x_second = x_first + tolerance
            Do While x_second < m_upbound
                fvaluex_first = m_Function.getFunctionValue(x_first, p, inputName)
                x_second = x_first + tolerance
                fvaluex_second = m_Function.getFunctionValue(x_second, p, inputName)
                ' An exact zero on a grid point is recorded once, on the step that ends at it, or on
                ' the first step when it lies on the low bound.
                If fvaluex_first * fvaluex_second < 0.0 OrElse fvaluex_second = 0.0 OrElse (fvaluex_first = 0.0 AndAlso x_first = m_lowbound) Then  'there is a solution in the interval(x_first, x_second)
                    m_NofSolutions += 1
                    ReDim Preserve m_lowInterval(UBound(m_lowInterval) + 1)
                    m_lowInterval(UBound(m_lowInterval)) = x_first

                    ReDim Preserve m_highInterval(UBound(m_highInterval) + 1)
                    m_highInterval(UBound(m_highInterval)) = x_second
                End If

                ' Stops once NofMaxSolutions brackets are found. Setting it to 1 keeps only the
                ' first root found from the low end.
                If m_NofSolutions = m_NofMaxSolutions Then Return m_NofSolutions
                x_first = x_second     'next interval
                x_second = x_second + tolerance
            Loop

            Return m_NofSolutions

        End Function

        ''' <summary>
        ''' f(lowbound) and f(highbound) must differ in sign or be zero. Each pass keeps the half
        ''' that still brackets the change. From a width of 100, 27 halvings bring it below 1e-6
        ''' (100 / 2^27 is about 7.5e-7).
        ''' </summary>
        Private Function getSingleSolutionBisection(ByVal p() As Double, ByVal inputName As String, ByVal lowbound As Double, ByVal highbound As Double) As Double
            m_NofIterations = 0

            Dim fvalueLow, fvalueMid As Double

            Dim low As Double = lowbound
            Dim upper As Double = highbound
            Dim mid As Double

            Do
                ' f(low) is recomputed on every pass, so each iteration costs two function calls.
                fvalueLow = m_Function.getFunctionValue(low, p, inputName)
                mid = (low + upper) / 2.0
                fvalueMid = m_Function.getFunctionValue(mid, p, inputName)
                If (fvalueLow * fvalueMid <= 0.0) Then
                    upper = mid
                Else
                    low = mid
                End If
                m_NofIterations += 1

                ' When iterations run out, the current low end is returned and flagged as not
                ' converged.
                If m_NofIterations > m_iterationsmax Then
                    m_isConverge = False
                    Return low
                End If
            Loop Until (Math.Abs(upper - low) < m_tolerance)

            ' A result within tolerance of the solver's configured bounds is flagged as not
            ' converged, because bisection drifts to an end when no sign change lies inside.
            If (Math.Abs(m_lowbound - low) < m_tolerance) Or (Math.Abs(m_upbound - low) < m_tolerance) Then
                m_isConverge = False
            Else
                m_isConverge = True
            End If

            ' Returns the lower end of the final bracket, which lies within m_tolerance of the
            ' root.
            Return low

        End Function

    End Class
    ' end of class
End Namespace
