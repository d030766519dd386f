/*
 * Supplies the type keyword step for the shared definition parser, which then replaces the
 * procedure name and rewrites CREATE or ALTER.
 */
namespace Jalvaria.DBGhost.Common
{
	/// <summary>
	/// Adds recognition of the full word PROCEDURE and of its short form PROC; both are
	/// followed by the object name.
	/// </summary>
	public class SprocDefinitionParser : SQLDefinitionParser
	{
		/// <summary>
		/// Parse keeps state in instance fields, so callers sharing this instance must not overlap
		/// calls.
		/// </summary>
		public static SprocDefinitionParser Instance = new SprocDefinitionParser();

		protected override bool TypeFirstLetter()
		{
			return P();
		}

		protected override void TypeKeywordSubMachine()
		{

			// Letters are copied as they match. A mismatch sends the rest of the word through
			// StepPastUnknownToken, and the FINISH fallback copies the remaining text with no name
			// change.
			State	 fallback = State.FINISH;
			VState keywordState = VState.P;

			OutputCurrentChar();
			while (PeekNextChar())
			{
				GetNextChar();
				
				switch (keywordState)
				{
					case VState.P:
						if (R())
						{
							OutputCurrentChar();
							keywordState = VState.PR;
						}
						else
						{
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case VState.PR:
						if (O())
						{
							OutputCurrentChar();
							keywordState = VState.PRO;
						}
						else
						{
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case VState.PRO:
						if (C())
						{
							OutputCurrentChar();
							keywordState = VState.PROC;
						}
						else
						{
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					// PROC is complete here: an E continues toward PROCEDURE, and a non-letter
					// ends the short form. So "PROC dbo.p" goes on to read the name, while "PROCS"
					// is passed through unchanged.
					case VState.PROC:
						if (E())
						{
							OutputCurrentChar();
							keywordState = VState.PROCE;
						}
						else if (!Letter() || Whitespace())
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
					break;

					case VState.PROCE:
						if (D())
						{
							OutputCurrentChar();
							keywordState = VState.PROCED;
						}
						else
						{
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case VState.PROCED:
						if (U())
						{
							OutputCurrentChar();
							keywordState = VState.PROCEDU;
						}
						else
						{
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case VState.PROCEDU:
						if (R())
						{
							OutputCurrentChar();
							keywordState = VState.PROCEDUR;
						}
						else
						{
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case VState.PROCEDUR:
						if (E())
						{
							OutputCurrentChar();
							keywordState = VState.PROCEDURE;
						}
						else
						{
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case VState.PROCEDURE:
						// Only a non-letter after PROCEDURE hands control to name reading.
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
			P, PR, PRO, PROC, PROCE, PROCED, PROCEDU, PROCEDUR, PROCEDURE
		}
	}
}
