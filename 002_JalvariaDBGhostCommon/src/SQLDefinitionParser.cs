/*
 * Rewrites the header of a SQL object definition. The leading CREATE or ALTER word becomes ALTER
 * or CREATE according to the alter flag, the subclass's type keyword is copied as written, and the
 * object name becomes the bracketed schema and name passed to Parse. Text after the name is copied
 * unchanged. Parse resets the instance fields and runs StateMachine, which reads one character at
 * a time and hands off to sub-machines for keywords, names and comments; each one advances the
 * shared position and sets CurrentState before returning.
 */
using System;
using System.Collections.Specialized;
using System.Text;

namespace Jalvaria.DBGhost.Common
{
	/// <summary>
	/// Subclasses supply the type keyword through TypeFirstLetter and TypeKeywordSubMachine, which
	/// either sets EXPECTING_OBJECT_NAME or leaves through StepPastUnknownToken.
	/// </summary>
	public abstract class SQLDefinitionParser
	{
		/// <summary>
		/// Letter-named members track how much of CREATE or ALTER has been matched; FINISH copies
		/// the rest of the input unchanged.
		/// </summary>
		protected enum State
		{
			EXPECTING_ALTER_OR_CREATE_KEYWORD,
			A, AL, ALT, ALTE, ALTER,
			C, CR, CRE, CREA, CREAT, CREATE,
			EXPECTING_TYPE_KEYWORD,
			EXPECTING_OBJECT_NAME,
			NAME_PART, BRACKETED_IDENTIFIER, END_BRACKET,
			QUOTED_IDENTIFIER, END_QUOTE, PLAIN_IDENTIFIER,
			EXPECTING_DOT, FINISH,
			HYPHEN, IN_SIMPLE_COMMENT, SLASH, IN_BLOCK_COMMENT,
			STAR
		}

		/// <summary>
		/// Index of the next unread character: PeekNextChar reads it without moving, GetNextChar
		/// reads and advances, and RewindNextChar steps back so the last character is read again.
		/// </summary>
		private int _pos;
		protected char CurrentChar;
		protected State CurrentState;

		private char[] _input;
		private StringBuilder _output;
		/// <summary>
		/// Scratch text shared by the keyword and name machines, each of which clears it before
		/// use.
		/// </summary>
		private StringBuilder _buffer;
		private string _schema;
		private string _name;
		private bool _alterMode = false;

		public string Parse(string definition, string schema, string name)
		{
			return Parse(definition, schema, name, false);
		}

		/// <summary>
		/// All parse state is reset here, so one instance can be reused for successive calls. For
		/// example, "CREATE VIEW dbo.v AS" with schema s, name n and alter true yields "ALTER VIEW
		/// [s].[n] AS".
		/// </summary>
		public string Parse(string definition, string schema, string name, bool alter)
		{
			_alterMode = alter;

			_pos = 0;

			_input = definition.ToCharArray();
			_output = new StringBuilder();
			_buffer = new StringBuilder();

			_schema = schema;
			_name = name;
			
			StateMachine();

			return _output.ToString();
		}

		/// <summary>
		/// Sub-machines consume characters themselves and usually rewind one, so the character that
		/// ended them is read again here under the new state.
		/// </summary>
		private void StateMachine()
		{
			CurrentState = State.EXPECTING_ALTER_OR_CREATE_KEYWORD;

			while (PeekNextChar())
			{
				GetNextChar();

				switch (CurrentState)
				{
					// Text before the first keyword is copied. Any C or A starts a keyword
					// attempt, and a word that proves not to be CREATE or ALTER is copied through
					// its next whitespace.
					case State.EXPECTING_ALTER_OR_CREATE_KEYWORD:
						if (C())
						{
							CreateKeywordSubMachine();
						}
						else if (A())
						{
							AlterKeywordSubMachine();
						}
						else if (Dash())
						{
							LineCommentSubMachine();
						}
						else if (ForwardSlash())
						{
							BlockCommentSubMachine();
						}
						else OutputCurrentChar();
					break;

					case State.EXPECTING_TYPE_KEYWORD:
						if (TypeFirstLetter())
						{
							TypeKeywordSubMachine();
						}
						else if (Dash())
						{
							LineCommentSubMachine();
						}
						else if (ForwardSlash())
						{
							BlockCommentSubMachine();
						}
						else if (Whitespace())
						{
							OutputCurrentChar();
						}
						else
						{
							// The first character that is neither whitespace, a comment nor the
							// start of the type keyword ends rewriting, and it and everything
							// after it are copied.
							OutputCurrentChar();
							CurrentState = State.FINISH;
						}
					break;

					case State.EXPECTING_OBJECT_NAME:
						if (Dash())
						{
							LineCommentSubMachine();
						}
						else if (ForwardSlash())
						{
							BlockCommentSubMachine();
						}
						else if (Whitespace())
						{
							OutputCurrentChar();
						}
						else NameSubMachine();
					break;

					case State.FINISH:
						OutputCurrentChar();
						// Copies the whole remainder in one append, then moves _pos to the end so
						// the loop stops.
						_output.Append(_input, _pos, _input.Length - _pos);
						_pos = _input.Length;
					break;
				}
			}
		}

		/// <summary>
		/// The letters are buffered so the original spelling can be written back when the word is
		/// not CREATE. For example, in "CREDIT" the D fails, so "CRE" is written and
		/// StepPastUnknownToken copies "DIT".
		/// </summary>
		private void CreateKeywordSubMachine()
		{
			State fallback = CurrentState;
			CurrentState = State.C;
			_buffer.Length = 0;

			_buffer.Append(CurrentChar);

			while (PeekNextChar())
			{
				GetNextChar();
				
				switch (CurrentState)
				{
					case State.C:
						if (R())
						{
							_buffer.Append(CurrentChar);
							CurrentState = State.CR;
						}
						else
						{
							_output.Append(_buffer);
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case State.CR:
						if (E())
						{
							_buffer.Append(CurrentChar);
							CurrentState = State.CRE;
						}
						else
						{
							_output.Append(_buffer);
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case State.CRE:
						if (A())
						{
							_buffer.Append(CurrentChar);
							CurrentState = State.CREA;
						}
						else
						{
							_output.Append(_buffer);
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case State.CREA:
						if (T())
						{
							_buffer.Append(CurrentChar);
							CurrentState = State.CREAT;
						}
						else
						{
							_output.Append(_buffer);
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case State.CREAT:
						if (E())
						{
							_buffer.Append(CurrentChar);
							CurrentState = State.CREATE;
						}
						else
						{
							_output.Append(_buffer);
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case State.CREATE:
						// Any non-letter ends the keyword. The replacement word is written instead
						// of the buffer, and the rewind leaves the terminator for the main loop.
						if (!Letter() || Whitespace())
						{
                          if (_alterMode)
                            _output.Append("ALTER");
                          else
                            _output.Append("CREATE");
							RewindNextChar();
							CurrentState = State.EXPECTING_TYPE_KEYWORD;
							return;
						}
						else
						{
							_output.Append(_buffer);
							StepPastUnknownToken(fallback);
							return;
						}
				}
			}
		}

		/// <summary>
		/// Same scheme as CreateKeywordSubMachine, so an existing ALTER is also rewritten by the
		/// alter flag.
		/// </summary>
		private void AlterKeywordSubMachine()
		{
			State fallback = CurrentState;
			CurrentState = State.A;
			_buffer.Length = 0;
			_buffer.Append(CurrentChar);

			while (PeekNextChar())
			{
				GetNextChar();
				
				switch (CurrentState)
				{
					case State.A:
						if (L())
						{
							_buffer.Append(CurrentChar);
							CurrentState = State.AL;
						}
						else
						{
							_output.Append(_buffer);
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case State.AL:
						if (T())
						{
							_buffer.Append(CurrentChar);
							CurrentState = State.ALT;
						}
						else
						{
							_output.Append(_buffer);
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case State.ALT:
						if (E())
						{
							_buffer.Append(CurrentChar);
							CurrentState = State.ALTE;
						}
						else
						{
							_output.Append(_buffer);
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case State.ALTE:
						if (R())
						{
							_buffer.Append(CurrentChar);
							CurrentState = State.ALTER;
						}
						else
						{
							_output.Append(_buffer);
							StepPastUnknownToken(fallback);
							return;
						}
					break;

					case State.ALTER:
						if (!Letter() || Whitespace())
						{
                          if (_alterMode)
                            _output.Append("ALTER");
                          else
                            _output.Append("CREATE");
							RewindNextChar();
							CurrentState = State.EXPECTING_TYPE_KEYWORD;
							return;
						}
						else
						{
							_output.Append(_buffer);
							StepPastUnknownToken(fallback);
							return;
						}
				}
			}
		}

		protected virtual void TypeKeywordSubMachine() {}
		protected virtual bool TypeFirstLetter() { return false; }

		/// <summary>
		/// Replaces a one- or two-part name with [schema].[name]. The parsed parts are used only
		/// for their count, and any other count throws.
		/// </summary>
		private void NameSubMachine()
		{
			StringCollection parts = NamePartsSubMachine();
			if (parts == null) throw new Exception("Failed to read any name parts.");
			if (parts.Count == 1 || parts.Count == 2)
			{
				_output.Append(AddBrackets(_schema) + "." + AddBrackets(_name));
			}
			else throw new Exception("Expected 1 or 2 name parts for the object name.");
			CurrentState = State.FINISH;
		}

		/// <summary>
		/// Splits the name at dots into parts that keep their delimiters; for example, "[a]].b].c"
		/// gives "[a]].b]" and "c". The rewind re-reads the name's first character, already
		/// consumed by the main loop.
		/// </summary>
		private StringCollection NamePartsSubMachine()
		{
			StringCollection parts = new StringCollection();
			CurrentState = State.NAME_PART;
			RewindNextChar();

			while (PeekNextChar())
			{
				GetNextChar();

				switch (CurrentState)
				{
					case State.NAME_PART:
						_buffer.Length = 0;
						_buffer.Append(CurrentChar);
						if (OpenSquare())
						{
							CurrentState = State.BRACKETED_IDENTIFIER;
                        }
						else if (DoubleQuote())
						{
							CurrentState = State.QUOTED_IDENTIFIER;
                        }
						else if (!Whitespace())
                        {
							CurrentState = State.PLAIN_IDENTIFIER;
						}
					break;

					case State.BRACKETED_IDENTIFIER:
						if (CloseSquare()) CurrentState = State.END_BRACKET;
						_buffer.Append(CurrentChar);
					break;
					case State.END_BRACKET:
						// A second ] is an escaped bracket, and any other character ends the part
						// and is rewound for EXPECTING_DOT; END_QUOTE treats doubled quotes the
						// same way.
						if (CloseSquare())
						{
							CurrentState = State.BRACKETED_IDENTIFIER;
							_buffer.Append(CurrentChar);
						}
						else
						{
							CurrentState = State.EXPECTING_DOT;
							RewindNextChar();
							parts.Add(_buffer.ToString());
							_buffer.Length = 0;
						}
					break;

					case State.QUOTED_IDENTIFIER:
						if (DoubleQuote()) CurrentState = State.END_QUOTE;
						_buffer.Append(CurrentChar);
					break;
					case State.END_QUOTE:
						if (DoubleQuote())
						{
							CurrentState = State.QUOTED_IDENTIFIER;
							_buffer.Append(CurrentChar);
						}
						else
						{
							CurrentState = State.EXPECTING_DOT;
							RewindNextChar();
							parts.Add(_buffer.ToString());
							_buffer.Length = 0;
						}
					break;

					case State.PLAIN_IDENTIFIER:
						if (UndelimitedIdentifierChar()) _buffer.Append(CurrentChar);
						else
						{
							CurrentState = State.EXPECTING_DOT;
							RewindNextChar();
							parts.Add(_buffer.ToString());
							_buffer.Length = 0;
						}
					break;

					// Whitespace after a part is collected in the buffer. When a non-dot follows,
					// _pos moves back over it so that FINISH copies the whitespace.
					case State.EXPECTING_DOT:
						if (Dot())
						{
							CurrentState = State.NAME_PART;
						}
						else if (Whitespace())
						{
							_buffer.Append(CurrentChar);
						}
						else
						{
							RewindNextChar();
							_pos -= _buffer.Length;
							_buffer.Length = 0;
							return parts;
						}
					break;
				}
			}

			// Input ended inside the name, so whatever is buffered becomes the last part.
			parts.Add(_buffer.ToString());
			return parts;
		}

		/// <summary>
		/// Copies a -- comment through its first \n or \r and restores the caller's state. A lone -
		/// is copied, and the next character is rewound for the caller.
		/// </summary>
		private void LineCommentSubMachine()
		{
			State fallback = CurrentState;
			CurrentState = State.HYPHEN;

			OutputCurrentChar();
			while (PeekNextChar())
			{
				GetNextChar();

				switch (CurrentState)
				{
					case State.HYPHEN:
						if (Dash())
						{
							OutputCurrentChar();
							CurrentState = State.IN_SIMPLE_COMMENT;
						}
						else
						{
							RewindNextChar();
							CurrentState = fallback;
							return;
						}
					break;

					case State.IN_SIMPLE_COMMENT:
						OutputCurrentChar();
						if (CurrentChar == '\n' || CurrentChar == '\r')
						{
							CurrentState = fallback;
							return;
						}
					break;
				}
			}
		}

		private void BlockCommentSubMachine()
		{
			State fallback = CurrentState;
			CurrentState = State.SLASH;

			OutputCurrentChar();
			while (PeekNextChar())
			{
				GetNextChar();

				switch (CurrentState)
				{
					case State.SLASH:
						if (Star())
						{
							OutputCurrentChar();
							CurrentState = State.IN_BLOCK_COMMENT;
						}
						else
						{
							RewindNextChar();
							CurrentState = fallback;
							return;
						}
					break;

					case State.IN_BLOCK_COMMENT:
						OutputCurrentChar();
						if (Star()) CurrentState = State.STAR;
					break;

					case State.STAR:
						OutputCurrentChar();
						if (ForwardSlash())
						{
							CurrentState = fallback;
							return;
						}
						else if (Star()) CurrentState = State.STAR;
						else CurrentState = State.IN_BLOCK_COMMENT;
					break;
				}
			}
		}
		
		/// <summary>
		/// Rewinds to the character that failed to match, then copies up to and including the next
		/// whitespace.
		/// </summary>
		protected void StepPastUnknownToken(State fallback)
		{
			CurrentState = fallback;
			RewindNextChar();
			while (PeekNextChar())
			{
				GetNextChar();
				OutputCurrentChar();
				if (Whitespace())
				{
					return;
				}
			}
		}

		/// <summary>
		/// Throws past the end, but every loop shown calls it only after PeekNextChar returns true.
		/// </summary>
		protected void GetNextChar()
		{
			if (_pos <= _input.Length - 1)
			{
				CurrentChar = _input[_pos++];
			}
			else throw new Exception("Input finished.");
		}

		protected bool PeekNextChar()
		{
			if (_pos <= _input.Length - 1)
			{
				CurrentChar = _input[_pos];
				return true;
			}
			else return false;
		}

		protected void RewindNextChar()
		{
			_pos--;
		}

		protected void OutputCurrentChar()
		{
			_output.Append(CurrentChar);
		}

		protected void WriteOutput(string s)
		{
			_output.Append(s);
		}

		protected void WriteOutput(char c)
		{
			_output.Append(c);
		}

		/// <summary>
		/// Quoted or bracketed names are kept as given; others are bracketed with ] doubled, so a]b
		/// becomes [a]]b].
		/// </summary>
		private string AddBrackets(string name)
		{
			if (name.StartsWith("\"") && name.EndsWith("\"")) return name;
			else if (name.StartsWith("[") && name.EndsWith("]")) return name;
			else
			{
				name = "[" + name.Replace("]", "]]") + "]";
				return name;
			}
		}

		protected bool Dash()
		{
			return CurrentChar == '-';
		}

		protected bool ForwardSlash()
		{
			return CurrentChar == '/';
		}

		protected bool Star()
		{
			return CurrentChar == '*';
		}

		protected bool Dot()
		{
			return CurrentChar == '.';
		}

		protected bool OpenSquare()
		{
			return CurrentChar == '[';
		}

		protected bool CloseSquare()
		{
			return CurrentChar == ']';
		}

		protected bool DoubleQuote()
		{
			return CurrentChar == '\"';
		}

		protected bool Whitespace()
		{
			return Char.IsWhiteSpace(CurrentChar);
		}

		protected bool Letter()
		{
			return Char.IsLetter(CurrentChar);
		}

		protected bool UndelimitedIdentifierChar()
		{
			return Char.IsLetterOrDigit(CurrentChar)
				|| CurrentChar == '_'
				|| CurrentChar == '@'
				|| CurrentChar == '#'
				|| CurrentChar == '$';
		}

		protected bool A() {return (CurrentChar == 'A' || CurrentChar == 'a');}
		protected bool B() {return (CurrentChar == 'B' || CurrentChar == 'b');}
		protected bool C() {return (CurrentChar == 'C' || CurrentChar == 'c');}
		protected bool D() {return (CurrentChar == 'D' || CurrentChar == 'd');}
		protected bool E() {return (CurrentChar == 'E' || CurrentChar == 'e');}
		protected bool F() {return (CurrentChar == 'F' || CurrentChar == 'f');}
		protected bool G() {return (CurrentChar == 'G' || CurrentChar == 'g');}
		protected bool H() {return (CurrentChar == 'H' || CurrentChar == 'h');}
		protected bool I() {return (CurrentChar == 'I' || CurrentChar == 'i');}
		protected bool J() {return (CurrentChar == 'J' || CurrentChar == 'j');}
		protected bool K() {return (CurrentChar == 'K' || CurrentChar == 'k');}
		protected bool L() {return (CurrentChar == 'L' || CurrentChar == 'l');}
		protected bool M() {return (CurrentChar == 'M' || CurrentChar == 'm');}
		protected bool N() {return (CurrentChar == 'N' || CurrentChar == 'n');}
		protected bool O() {return (CurrentChar == 'O' || CurrentChar == 'o');}
		protected bool P() {return (CurrentChar == 'P' || CurrentChar == 'p');}
		protected bool Q() {return (CurrentChar == 'Q' || CurrentChar == 'q');}
		protected bool R() {return (CurrentChar == 'R' || CurrentChar == 'r');}
		protected bool S() {return (CurrentChar == 'S' || CurrentChar == 's');}
		protected bool T() {return (CurrentChar == 'T' || CurrentChar == 't');}
		protected bool U() {return (CurrentChar == 'U' || CurrentChar == 'u');}
		protected bool V() {return (CurrentChar == 'V' || CurrentChar == 'v');}
		protected bool W() {return (CurrentChar == 'W' || CurrentChar == 'w');}
		protected bool X() {return (CurrentChar == 'X' || CurrentChar == 'x');}
		protected bool Y() {return (CurrentChar == 'Y' || CurrentChar == 'y');}
		protected bool Z() {return (CurrentChar == 'Z' || CurrentChar == 'z');}		
	}
}
