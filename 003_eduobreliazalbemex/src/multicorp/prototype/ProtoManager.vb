' Caches one prototype model per model name and hands out copies of it. Each prototype is
' described by a Model node in the default XML document that names its assembly and class. The
' model is created by reflection, with a fallback search of the loaded assemblies by type name,
' and then reads its default values. In a stand-alone session prototypes are loaded lazily on
' first request; otherwise the constructor loads them all at once. Callers receive a Clone of the
' prototype, except for CorrosionCase, which is handed over and removed from the cache.
Option Compare Text
Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.multicorp.basemodel

Imports System.Reflection
Imports edu.obrelia.zalbemex.multicorp.corrcase

Namespace multicorp.prototype
    Partial Public NotInheritable Class ProtoManager
#Region "Region of Local Member"
        Private Shared instance As ProtoManager
        Private prototypes As Dictionary(Of String, AbstractModel)
        ''' <summary>
        ''' Read by the constructor, which runs only once, and by getModel. Changing it after the
        ''' instance exists neither loads nor drops any prototype.
        ''' </summary>
        Private Shared isStandAlone As Boolean = True
#End Region

#Region "Region of Getter and Setter"

        Public Shared Property standAloneSession() As Boolean
            Get
                Return isStandAlone
            End Get
            Set(value As Boolean)
                ProtoManager.isStandAlone = value

            End Set
        End Property
#End Region

#Region "Region of Singlton"
        Private Sub New()
            prototypes = New Dictionary(Of String, AbstractModel)
            If Not isStandAlone Then Me.loadAllPrototypes()
        End Sub


        Public Shared Function getProtoManager() As ProtoManager

            If instance Is Nothing Then
                instance = New ProtoManager
            End If
            Return instance
        End Function
#End Region

#Region "Region of Public"
        Public Sub addPrototype(ByVal modelName As String)


            Dim qry = From node In DataController.getDefaultXDoc.Descendants("Model")
                      Where node.@name = modelName

            ' A name with no Model node adds nothing, and getModel then returns Nothing for that
            ' name.
            If qry.FirstOrDefault Is Nothing Then Return
            Dim assembly As String = qry.First.Attribute("assembly").Value
            Dim namespaceclass As String = qry.First.Attribute("className").Value
            Dim model As AbstractModel = getModelByReflection(modelName, assembly, namespaceclass)
            model.readDefaultValue()
            ' Dictionary.Add throws ArgumentException for a name that is already cached, so
            ' callers check the key first, as getModel does.
            prototypes.Add(modelName, model)
        End Sub

        Public Function getModel(ByVal modelName As String) As AbstractModel
            If Not prototypes.ContainsKey(modelName) And ProtoManager.isStandAlone Then
                Me.addPrototype(modelName)
            End If

            If prototypes.ContainsKey(modelName) Then
                ' Under Option Compare Text this test ignores letter case, but the dictionary
                ' lookup above does not. The case prototype is removed instead of cloned, so in a
                ' stand-alone session the next request rebuilds a fresh one from the XML.
                If modelName = "CorrosionCase" Then
                    Dim cc As CorrosionCase = prototypes(modelName)
                    prototypes.Remove(modelName)
                    Return cc
                End If
                Return prototypes(modelName).Clone

            End If
            Return Nothing
        End Function

        Private Function getModelByReflection(ByVal modelName As String, ByVal assemblyName As String, ByVal classPath As String) As AbstractModel
            Dim model As AbstractModel = Nothing
            Try

                ' If the type is missing, t is Nothing and the next line throws. That error, and
                ' any failure to load the assembly, falls through to getModelByName.
                Dim ass As Assembly = Assembly.Load(assemblyName)
                Dim t As Type = ass.GetType(classPath)

                Dim constructors As ConstructorInfo() = t.GetConstructors()
                For Each ctor As ConstructorInfo In constructors
                    If ctor.GetParameters.Count = 0 Then
                        model = ctor.Invoke(Nothing)
                        Exit For
                    End If

                Next
            Catch ex As Exception
                model = getModelByName(modelName)

            End Try


            Return model
        End Function

        Private Function getModelByName(ByVal modelname As String) As AbstractModel
            ' A concrete model class bears its model's name; it is looked up in the loaded assemblies.
            For Each ass As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                ' Dynamic assemblies are skipped because GetExportedTypes is not supported on
                ' them.
                If ass.IsDynamic Then Continue For
                For Each t As Type In ass.GetExportedTypes()
                    If t.Name = modelname AndAlso Not t.IsAbstract AndAlso GetType(AbstractModel).IsAssignableFrom(t) Then Return Activator.CreateInstance(t)
                Next
            Next
            Return Nothing
        End Function


#End Region


    End Class

End Namespace
