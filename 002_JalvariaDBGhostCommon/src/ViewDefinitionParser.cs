/*
 * Makes VIEW the type keyword, so the shared definition parser can put the given schema and name
 * into a view header.
 */
namespace Jalvaria.DBGhost.Common
{
	public class ViewDefinitionParser : SQLDefinitionParser
	{
		public static ViewDefinitionParser Instance = new ViewDefinitionParser();

		protected override bool TypeFirstLetter()
		{
			return V();
		}

		/// <summary>
		/// Matches VIEW in any case and copies its letters. A non-letter afterwards moves on to
		/// name reading; anything else passes the text through under FINISH.
		/// </summary>
		protected override void TypeKeywordSubMachine()
		{
			State fallback = State.FINISH;
			VState keywordState = VState.V;

			OutputCurrentChar();
			while (PeekNextChar())
			{
				GetNextChar();
				
				switch (keywordState)
				{
					case VState.V:
						if (I())
						{
							OutputCurrentChar();
							keywordState = VState.VI;
						}
						else
						{
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case VState.VI:
						if (E())
						{
							OutputCurrentChar();
							keywordState = VState.VIE;
						}
						else
						{
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case VState.VIE:
						if (W())
						{
							OutputCurrentChar();
							keywordState = VState.VIEW;
						}
						else
						{
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case VState.VIEW:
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
			V, VI, VIE, VIEW
		}
	}
}
