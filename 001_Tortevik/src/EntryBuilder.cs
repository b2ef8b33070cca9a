/*
 * Collects text fragments for one entry and sends them to different outputs. AddString and
 * AddStringList fill one shared list. GetCompleteEntryAsString joins the list with blank lines,
 * and WriteToDiary makes each string its own diary entry tied to the optional location. The
 * writers never clear the list, so call ClearEntries before reusing a builder.
 */
using System.Collections.Generic;
using System.IO;

public class EntryBuilder
{
	private Tortevik.LocationManager.Location loc;

	private List<string> strings = new List<string>();

	public EntryBuilder(Tortevik.LocationManager.Location entry_location = null) { loc = entry_location; }

	/// <summary>
	/// Null strings are dropped, and returning this lets calls be chained.
	/// </summary>
	public EntryBuilder AddString(string str)
	{
		if (str != null)
		{
			strings.Add(str);
		}
		return this;
	}

	/// <summary>
	/// When joining, the whole list becomes a single item via GetStringSeq; otherwise items are
	/// added without AddString's null check, which is why each writer below skips nulls.
	/// </summary>
	public void AddStringList(List<string> string_list, bool join_in_sequence = false)
	{
		if (join_in_sequence)
		{
			strings.Add(HelperFunctions.GetStringSeq(string_list, 0));
		}
		else
		{
			foreach (string str in string_list)
			{
				strings.Add(str);
			}
		}
	}

	public string GetCompleteEntryAsString()
	{
		System.Text.StringBuilder builder = new System.Text.StringBuilder();

		// Separators go only between items, so a list of one string comes back unchanged.
		int last = strings.Count - 1;

		for (int i = 0; i < strings.Count; ++i)
		{
			builder.Append(strings[i]);

			if (i < last)
			{
				builder.Append("\n\n");
			}
		}

		return builder.ToString();
	}

	public void WriteToDiary(Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities priority = Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities.Low)
	{
		foreach (string str in strings)
		{
			if (str != null)
			{
				Tortevik.DiaryManager.AddEntry(new Tortevik.DiaryManager.StaticDiaryEntry(str, loc, priority));
			}
		}
	}

	public void WriteToDebugger()
	{
		System.Text.StringBuilder builder = new System.Text.StringBuilder();

		builder.Append("\n");

		foreach (string str in strings)
		{
			if (str != null)
			{
				builder.Append(str);
				builder.Append("\n");
			}
		}

		Tortevik.DebugManager.Log.Write(builder.ToString(), false);
	}

	public void WriteToFile()
	{
		foreach (string str in strings)
		{
			if (str != null)
			{
				// The file is opened in append mode once per string, so each string adds one line
				// after any earlier content.
				using (StreamWriter sw = new StreamWriter("C:\\Users\\player\\Documents\\Zafehouse Diaries\\debug.txt", true))
				{
					sw.WriteLine(str);
				}
			}
		}
	}

	public void ClearEntries() { strings = new List<string>(); }
}
