using System.Data;

namespace dorrador.Sys.Eval
{
	/// <summary>
	/// Evaluates an arithmetic expression (numbers, + - * /, brackets) as the liquidity formulas
	/// write it once their position references are replaced by values.
	/// </summary>
	public class EvalFunctions
	{
		public object Evaluate(string sExpression)
		{
			return new DataTable().Compute(sExpression, "");
		}
	}
}
