Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace basemodel
    ''' <summary>
    ''' The base class to obtain flow variables. 
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class FlowCharacteristics
        Inherits Solvable

#Region "Variable Declaration"

		Protected mPipeSection As PipeSection
		Private mFlowModel As FlowModel

#End Region

#Region "Constructor"
		''' <summary>
		''' Keeps the flow model and pipe section as given. setPipeSection can later move the same
		''' object to another section without rebuilding it.
		''' </summary>
		Sub New(ByRef flow As FlowModel, ByRef section As PipeSection)
			mFlowModel = flow
			mPipeSection = section
		End Sub

		''' <summary>
		''' Subclasses compute their flow values here. Any getter below that a subclass does not
		''' override keeps returning its default.
		''' </summary>
		Public MustOverride Sub calculate()

		Public Property flowModel() As FlowModel
			Get
				Return mFlowModel
			End Get
			Set(ByVal value As FlowModel)
				mFlowModel = value
			End Set
		End Property
		Public Sub setPipeSection(ByRef section As PipeSection)
			mPipeSection = section
		End Sub

#End Region

#Region "Calculated Values"

        ''' <summary>
        ''' Returns liquid layer thickness in pipeline flow.
        ''' </summary>
		Public Overridable Function getLiquidLayerThickness() As Double
			' NaN marks a value this flow regime does not provide. Test it with Double.IsNaN,
			' because NaN never compares equal, not even to itself.
			Return Double.NaN
		End Function

        ''' <summary>
        ''' Returns total pressure in pipeline flow.
        ''' </summary>
		Public Overridable Function getTotalPressureDrop() As Double
			Return Double.NaN
		End Function

        ''' <summary>
        ''' Returns liquid layer holdup in pipeline flow.
        ''' </summary>
		Public Overridable Function getLiquidHoldUp() As Double
			Return Double.NaN
		End Function

        ''' <summary>
        ''' Returns liquid layer shear stress in pipeline flow.
        ''' </summary>
		Public Overridable Function getWallLiquidShearStress() As Double
			Return Double.NaN
		End Function

        ''' <summary>
        ''' Returns liquid layer velocity in pipeline flow.
        ''' </summary>
		Public Overridable Function getInSituLiquidVelocity() As Double
			Return Double.NaN
		End Function

        ''' <summary>
        ''' Returns gas velosity in pipeline flow.
        ''' </summary>
		Public Overridable Function getInSituGasVelocity() As Double
			Return Double.NaN
		End Function

        ''' <summary>
        ''' Returns entrainment faction of the pipeline.
        ''' </summary>
		Public Overridable Function getEntrainmentFraction() As Double
			Return Double.NaN
		End Function

        ''' <summary>
        ''' Returns slug frequency in pipeline flow.
        ''' </summary>
		Public Overridable Function getSlugFrequency() As Double
			Return Double.NaN
		End Function

        ''' <summary>
        ''' Returns hydraulic liquid diameter in pipeline flow.
        ''' </summary>
		Public Overridable Function getHydraulicLiqDiameter() As Double
			Return Double.NaN
		End Function

        ''' <summary>
        ''' Return liquid film velocity.
        ''' </summary>
		Public Overridable Function getInSituLiquidFilmVelocity() As Double
			Return Double.NaN
		End Function

        ''' <summary>
        ''' Return liquid film thickness.
        ''' </summary>
		Public Overridable Function getLiquidFilmThickness() As Double
			Return Double.NaN
		End Function


		Public Overridable Function heatLoss() As Double
			' The message reads the flow pattern parameter, so mFlowModel must be set before this
			' default runs, or the call throws.
			Trace.Write("Need to implement  function heatLoss for flow regime " & Me.mFlowModel.getParameter(NameList.FLOW_PATTERN).getStringValue)
			Return Double.NaN
		End Function

		Public Overridable Function calcWettingFactor() As Double
			' Unlike the other defaults this returns pi, not NaN, so callers always get a finite
			' number here.
			Return Math.PI
		End Function


#Region " Slug Flow"

		''' <summary>
		''' Retuns relative slug length. 
		''' </summary>
		Public Overridable Function getRelativeSlugLength() As Double
			Return Double.NaN
		End Function

		Public Overridable Function getSlugFrontVelocity() As Double
			Return Double.NaN
		End Function

		Public Overridable Function getLiquidLayerThicknessK() As Double
			Return Double.NaN
		End Function

		Public Overridable Function getLiquidLayerAreaK() As Double
			Return Double.NaN
		End Function


		Public Overridable Function getLiquidHoldUpSlug() As Double
			Return Double.NaN
		End Function

		Public Overridable Function getLiquidLayerPerimeter() As Double
			Return Double.NaN
		End Function
		''' <summary>
		''' Returns the gas interfacial shear stress value. 
		''' In case of Annular Flow model, shear stress is 
		''' calculated in Film thickness iteration. In case of others, 
		''' it is assumed to be the liquid wall shear stress (see Bubble Flow for an example of reference)
		''' </summary>
		Public Overridable Function getWallLiquidShearStressFilm() As Double
			Return Double.NaN
		End Function

		Public Overridable Function getInterfacialShearStress() As Double
			Return Double.NaN
		End Function

		Public Overridable Function getInterfacialPerimeter() As Double
			Return Double.NaN
		End Function

		Public Overridable Function getLiquidFilmArea() As Double
			Return Double.NaN
		End Function

		''' <summary>
		''' Returns 0, the default value of an unassigned Double. The signature takes a trial x, a
		''' parameter array and an input name, the same arguments Solver passes to getFunctionValue.
		''' </summary>
		Public Overrides Function getFunctionValue(ByVal x As Double, ByVal p() As Double, ByVal inputName As String) As Double
			'do nothing, to be overrided in solving parameters...
			Dim a As Double
			Return a
		End Function

#End Region


#End Region

	  End Class

End Namespace
