/*
 * Event data for installer progress: a message, a stage or percentage count, a flag saying whether
 * that count is a percentage, and an action type, all fixed at construction and read-only
 * afterward.
 */
using System;


namespace BancoDados
{
	internal class InstallStatusEventArgs : EventArgs
	{
		private string _Message;
		/// <summary>
		/// -1 means no stage was given; the message-only constructor leaves CompletedSoFar at -1.
		/// </summary>
		private int _Executionstage = -1;
		private bool _StatusIsPercentage = true;
		private string _type;

		internal InstallStatusEventArgs(string message)
		{
			_Message = message;
		}
		internal InstallStatusEventArgs(int executionstage)
		{
			_Executionstage = executionstage;
		}
		internal InstallStatusEventArgs(string message, int executionstage)
		{
			_Executionstage = executionstage;
			_Message = message;
		}

		internal InstallStatusEventArgs(string message, int executionstage, bool statusisapercent, string type)
		{
			_Executionstage = executionstage;
			_Message = message;
			_StatusIsPercentage = statusisapercent;
			_type = type;
		}
		internal string Message
		{
			get
			{
				return _Message;
			}
		}

		internal int CompletedSoFar
		{
			get
			{
				return _Executionstage;

			}
		}
		internal bool StatusIsPercentage
		{
			get
			{
				return _StatusIsPercentage;
			}
		}

		internal string ActionType
		{
			get
			{
				return _type;
			}
		}
	}
}
