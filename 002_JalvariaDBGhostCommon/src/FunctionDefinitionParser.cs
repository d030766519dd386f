/*
 * Recognises FUNCTION as the type keyword for the shared definition parser, so the parser can
 * rewrite a function header with a new schema and name and with CREATE or ALTER.
 */
namespace Jalvaria.DBGhost.Common
{
	public class FunctionDefinitionParser : SQLDefinitionParser
	{
		/// <summary>
		/// Parse keeps its progress in instance fields, so callers sharing this instance must not
		/// run Parse concurrently.
		/// </summary>
		public static FunctionDefinitionParser Instance = new FunctionDefinitionParser();

		protected override bool TypeFirstLetter()
		{
			return F();
		}

		/// <summary>
		/// The base machine calls this after reading an F and copies each matched letter in its
		/// original case. On any mismatch, StepPastUnknownToken copies the rest of the word and the
		/// FINISH fallback passes the remaining text through, so no name is replaced.
		/// </summary>
		protected override void TypeKeywordSubMachine()
		{
			State	 fallback = State.FINISH;
			VState keywordState = VState.F;

			OutputCurrentChar();
			while (PeekNextChar())
			{
				GetNextChar();
				
				switch (keywordState)
				{
					case VState.F:
						if (U())
						{
							OutputCurrentChar();
							keywordState = VState.FU;
						}
						else
						{
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case VState.FU:
						if (N())
						{
							OutputCurrentChar();
							keywordState = VState.FUN;
						}
						else
						{
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case VState.FUN:
						if (C())
						{
							OutputCurrentChar();
							keywordState = VState.FUNC;
						}
						else
						{
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case VState.FUNC:
						if (T())
						{
							OutputCurrentChar();
							keywordState = VState.FUNCT;
						}
						else
						{
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case VState.FUNCT:
						if (I())
						{
							OutputCurrentChar();
							keywordState = VState.FUNCTI;
						}
						else
						{
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case VState.FUNCTI:
						if (O())
						{
							OutputCurrentChar();
							keywordState = VState.FUNCTIO;
						}
						else
						{
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case VState.FUNCTIO:
						if (N())
						{
							OutputCurrentChar();
							keywordState = VState.FUNCTION;
						}
						else
						{
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					// A non-letter after FUNCTION is rewound for the base machine, which then
					// reads the object name.
					case VState.FUNCTION:
						if (!Letter() || Whitespace())
						{
							RewindNextChar();
							CurrentState = State.EXPECTING_OBJECT_NAME;
							return;
						}
						else
						{
							StepPastUnknownToken(fallback);
							return;
						}
				}
			}
		}

		private enum VState
		{
			F, FU, FUN, FUNC, FUNCT, FUNCTI, FUNCTIO, FUNCTION
		}
	}
}
