using System;

namespace SqlServerAnalysis
{
	/// <summary>
	/// Ошибка формы анализа (неверный файл измерений).
	/// </summary>
	public class AnalysisFormException : Exception
	{
		public AnalysisFormException(string message)
			: base(message)
		{
		}
	}
}
