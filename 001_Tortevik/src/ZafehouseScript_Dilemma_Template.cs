/*
 * Sets up a dilemma for Rescue mode that offers four answers, each named like the TemplateAnswer*
 * methods below, which supply its label and click outcome. Conditions always returns false, so as
 * shown this dilemma never qualifies. Answers one to three add a fixed diary entry and return
 * null, while answer four adds nothing and returns "MobyDick".
 */
using Tortevik;
using System.Collections.Generic;

public class ZafehouseScript_Dilemma_Template
{
	public static List<string> Dilemma_Template_Initialise(ref EventsManager.Dilemma _d)
	{
		List<string> _returnList = new List<string> ();

		// Each string matches a Dilemma_<string>_ShortDescription and _OnClick pair below, and
		// they are added in the order listed.
		_returnList.Add ("TemplateAnswer");
		_returnList.Add ("TemplateAnswer2");
		_returnList.Add ("TemplateAnswer3");
		_returnList.Add ("TemplateAnswer4");

		// Adds Rescue to the dilemma's existing mode list rather than replacing it.
		_d.ValidGameModes.Add (GameManager.GameModes.Rescue);
		
		return _returnList;
	}
	
	public static bool Dilemma_Template_Conditions(ref EventsManager.Dilemma _d)
	{
		// With a constant false, the dilemma's conditions are never met.
		return false;
	}
	
	public static string Dilemma_Template_ShortDescription(ref EventsManager.Dilemma _d)
	{
		// The short description for the dilemma itself is empty.
		return "";
	}

	public static string Dilemma_Template_LongDescription(ref EventsManager.Dilemma _d)
	{
		return "The safehouse is under attack. What would you like to do?";
	}

	public static string Dilemma_Template_OnClick(ref EventsManager.Dilemma _d)
	{
		// Returns null, as the answers that only write a diary entry do.
		return null;
	}
	
	public static string Dilemma_TemplateAnswer_ShortDescription(ref EventsManager.Dilemma _d)
	{
		return "Defend the place!";
	}
	
	public static string Dilemma_TemplateAnswer_OnClick(ref EventsManager.Dilemma _d)
	{
		DiaryManager.AddEntry (new DiaryManager.StaticDiaryEntry ("You defended well!"));

		return null;
	}
	
	
	public static string Dilemma_TemplateAnswer2_ShortDescription(ref EventsManager.Dilemma _d)
	{
		return "Run!";
	}
	
	public static string Dilemma_TemplateAnswer2_OnClick(ref EventsManager.Dilemma _d)
	{
		DiaryManager.AddEntry (new DiaryManager.StaticDiaryEntry ("You are a huge coward!"));
		return null;
	}

	public static string Dilemma_TemplateAnswer3_ShortDescription(ref EventsManager.Dilemma _d)
	{
		// Same label and outcome as answer 2, so two identical "Run!" choices appear.
		return "Run!";
	}
	
	public static string Dilemma_TemplateAnswer3_OnClick(ref EventsManager.Dilemma _d)
	{
		DiaryManager.AddEntry (new DiaryManager.StaticDiaryEntry ("You are a huge coward!"));
		return null;
	}

	public static string Dilemma_TemplateAnswer4_ShortDescription(ref EventsManager.Dilemma _d)
	{
		return "Expanded!";
	}
	
	public static string Dilemma_TemplateAnswer4_OnClick(ref EventsManager.Dilemma _d)
	{
		// The only OnClick that returns a non-null string, and the only answer that writes no
		// diary entry.
		return "MobyDick";
	}
}
