' Declares an evaluator: one method that maps an object to a result.
Namespace Evaluation
Public Interface IEvaluator
    Function Evaluate(ByVal E As Object) As Object
End Interface
End Namespace
