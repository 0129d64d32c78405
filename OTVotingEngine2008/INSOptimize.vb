''' <summary>
''' Exposes strategy settings to an optimizer in three group kinds: value ranges, OR choices and AND
''' choices. Each kind has a group lookup and a parameter lookup that takes a group name as sGroup.
''' Array arguments are ByRef, so an implementation may replace the caller's arrays; read results
''' from the arguments after the call.
''' </summary>
Interface INSOptimize
#Region "Methods"

  '---------------------------------------------------------------------SUPPORTING METHODS------------------------------------------------------------------

  ''' <summary>Resets Optimize with the last Optimize plan</summary>
  Sub Reset()

  '---------------------------IDENTIFIES THE GROUPS----------------------------
  ''' <summary>Gets the ranges groups for optimization</summary>
  Function GetRangeGroups(ByRef asGroup() As String) As Integer

  ''' <summary>Gets the OR groups for optimization</summary>
  Function GetValueOrGroups(ByRef asGroup() As String) As Integer

  ''' <summary>Gets the AND groups for optimization</summary>
  Function GetValueAndGroups(ByRef asGroup() As String) As Integer

  '------------------------IDENTIFIES THE PARAMETERS--------------------------
  ''' <summary>Gets the parameters within a group for optimization (using ranges)</summary>
  Function GetRangeParam(ByVal sGroup As String, ByRef aoParamId() As Object, ByRef afMinValue() As Single, ByRef afMaxValue() As Single, ByRef afIncrement() As Single) As Integer

  ''' <summary>Gets the parameters within a group for optimization (using or logic)</summary>
  Function GetValueOrParam(ByVal sGroup As String, ByRef aoParamId() As Object, ByRef aoValue() As Object) As Integer

  ''' <summary>Gets the parameters within a group for optimization (using and logic)</summary>
  Function GetValueAndParam(ByVal sGroup As String, ByRef aoParamId() As Object, ByRef aoValue() As Object) As Integer

  '-------------------------------SETTERS FOR MODELS--------------------------------
  ''' <summary>Sets a parameter value (using group and parameter)</summary>
  Sub SetParam(ByVal sGroup As String, ByVal oParamId As Object, ByVal oValue As Object)

  ''' <summary>Sets an optimize parameter value (using group and parameter)</summary>
  Sub SetOptParam(ByVal sGroup As String, ByVal oParamId As Object, ByVal oValue As Object)

#End Region

End Interface
