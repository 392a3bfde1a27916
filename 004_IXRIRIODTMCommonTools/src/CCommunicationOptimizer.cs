/*
 * Collects read or write command ids into one pending group and sends the whole group in one
 * asynchronous call on the communication object. Adding a command of the other kind first sends
 * the pending group through flush and starts a new one, so a group holds only reads or only
 * writes. Commands are keyed by id in a Hashtable, so they are sent in the table's own order
 * rather than the order they were added, and adding the same id twice to one group throws.
 */
using System;
using System.Collections;

using MIDETRA.DTM.PrivateFunctions;

namespace IXRIRIO.DTMCommonTools
{
    /// <summary>
    /// Summary description for CCommunicationOptimizer.
    /// </summary>
    internal class CCommunicationOptimizer
    {
        public CCommunicationOptimizer(ICommunication a_communication)
        {
			if (a_communication == null)
			{
				throw new ArgumentNullException("The communication object may not be null!");
			}

			m_communication = a_communication;
        }

        public void addReadCommand(string a_strCommandId)
        {
			checkCommandGroupType(CommandGroupType.Reading);

			// A read carries no value; flush sends only the keys.
			m_currentCommandGroup.Add(a_strCommandId, null);
        }

        public void addWriteCommand(string a_strCommandId, string a_strCommandValue)
        {
			checkCommandGroupType(CommandGroupType.Writing);

			m_currentCommandGroup.Add(a_strCommandId, a_strCommandValue);
		}

        public void flush()
		{
			if (m_currentCommandGroup.Count < 1)
			{
				return;
			}

			if (m_currentCommandGroupType == CommandGroupType.Unknown)
			{
				return;
			}

			// Ids and values are copied at the same index, so the i-th value sent belongs to the
			// i-th id.
			string[] l_strAllCommands = new string[m_currentCommandGroup.Count];
			int nCommandCounter = 0;

			if (m_currentCommandGroupType == CommandGroupType.Reading)
			{
				foreach(DictionaryEntry de in m_currentCommandGroup)
				{
					l_strAllCommands[nCommandCounter] = de.Key.ToString();
					nCommandCounter++;
				}
				m_communication.readAsyncGroup(l_strAllCommands);
			}
			else
			{
				string[] l_strCommandValues = new string[m_currentCommandGroup.Count];
				foreach(DictionaryEntry de in m_currentCommandGroup)
				{
					l_strAllCommands[nCommandCounter] = de.Key.ToString();
					l_strCommandValues[nCommandCounter] = de.Value.ToString();
					nCommandCounter++;
				}
				m_communication.writeAsyncGroup(l_strAllCommands, l_strCommandValues);
			}
        }

		#region Private Area

		#region Private Members

		private ICommunication m_communication = null;
		private Hashtable m_currentCommandGroup = new Hashtable();
		
		private CommandGroupType m_currentCommandGroupType = CommandGroupType.Unknown;
		private enum CommandGroupType
		{
			Reading = 0,
			/// <summary>
			/// Unknown is the starting state until the first command fixes the group's kind.
			/// </summary>
			Unknown = 1,
			Writing = 2
		}

		#endregion
		#region Private Methods

		private void checkCommandGroupType(CommandGroupType a_commandHashtableType)
		{
			if (m_currentCommandGroupType == CommandGroupType.Unknown)
			{
				m_currentCommandGroupType = a_commandHashtableType;
			}
			else if (m_currentCommandGroupType != a_commandHashtableType)
			{
				// The old group is sent before the table is replaced, so commands added earlier
				// are not dropped when the kind switches.
				flush();
				m_currentCommandGroupType = a_commandHashtableType;
				m_currentCommandGroup = new Hashtable();
			}
		}

		#endregion

		#endregion
    }
}
