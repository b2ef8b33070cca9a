//#################################################################
// EVENT TO REDUCE THE CONDITION OF GEAR IN THE GAME, FORNOW ONLY ARMOUR
//#################################################################

using System;
using System.Linq;

public class ZafehouseScript_GearConditionEvents
{
	
	
	public static void PeriodicEvent_GearConditionEvents_Initialise(ref DateTime first_trigger_date)
	{
		
		/* You can randomise the trigger date of the very first execution of the event: */
		first_trigger_date = first_trigger_date.AddMinutes(45);
	}

	
	public static void PeriodicEvent_GearConditionEvents_OnTrigger(ref DateTime next_trigger_date)
	{
		/* This is where you can randomise the next trigger date: */
		next_trigger_date = next_trigger_date.AddMinutes(Tortevik.GameManager.Random.Next(120,180));
		
		// select the Locations to destroy gear
		
		// grab all safe locations with survivors
		var locations = 
			Tortevik.GameState.Locations.AllLocations
			.Where
			(
				loc=>
				loc.Survivors.Count > 0 &&
				loc.GetZombieCount() == 0 &&
				!loc.BeingBreached()
			)
			.OrderBy(loc => Tortevik.GameManager.Random.NextDouble());
		
		foreach (var loc in locations) 
		{
		
		
   	
			// grab 1 randomstandard item of gear			
			var tools = loc.GetAllItems().GetItemsOfVisibility(
						Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious);

			var item_to_destroy  =
			tools.Where
			(
				item=>
				item.ItemTypes.Contains(Tortevik.ItemManager.Item.GameItemTypes.Tool) &&
				(item.GetProperty<Tortevik.ItemManager.Item.ToolProperties>().MeleeProtectionBonus > 0 ||
				item.GetProperty<Tortevik.ItemManager.Item.ToolProperties>().RangedProtectionBonus > 0) && 
				item.GetProperty<Tortevik.ItemManager.Item.ToolProperties>().ConditionBonus <= 1
				
			)
			.OrderBy(item => Tortevik.GameManager.Random.NextDouble())
			.FirstOrDefault();
			
			//destroying it
			if (!(item_to_destroy == null))
			{

				// get survioro that is destroying

				var survivor = loc.Survivors.Random();

				string singularplural = "the " + item_to_destroy.Name.ToLower();
				if (tools.Where(item=>item.Name == item_to_destroy.Name).Count() > 1)
				{
					singularplural = "one of the " + item_to_destroy.PluralName.ToLower();
				}
				
				string storyout = survivor + " thinks " + singularplural + " is beyond repair and "+
					"won't be useful to anyone. " + survivor.HeShe() + " threw it away. ";

				Tortevik.DiaryManager.AddEntry(loc, storyout);

				if (!(loc == null))
				loc.RemoveItem(item_to_destroy);
				item_to_destroy.Destroy();

				 
			}
		}
		
	}
}
