/*
 * Defines four food item types (snack, cooking ingredient, small meal and large meal) and adds
 * each one to the shared collection passed in by reference. Each item goes through the same steps
 * in the same order: construct it with singular and plural names, set value, weight and
 * durability, attach FoodProperties through CreateProperty and fill them in, add distribution
 * rules, and only then pass it to items.Add, so the collection receives a fully configured item.
 * The four local item variables are independent, and nothing is shared between them except the
 * collection.
 */
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;

/// <summary>
/// This script defines the food items.
/// </summary>
public class ZafehouseScript_Item_Food
{
	/// <summary>
	/// Adds items defined in this script file to the list of all known items.
	/// </summary>
	/// <param name="items">The collection of all known items, to which items defined in this script file will be added.</param>
	public static void AddItemsToGame(ref ItemCollection items)
	{
		//Create the item type
		Item snackitem = new Item("Snack", "Snacks");

		//Item data
		snackitem.ItemValue   = Item.GameItemValues.Low;
		// Durability starts equal to MaxDurability, so every food item here begins at full
		// condition, the same 100 and 100 the other item scripts use.
		snackitem.Weight      = Item.GameItemWeights.VeryLight;
		snackitem.Durability = 100;
		snackitem.MaxDurability = 100;

		//Properties
		Item.FoodProperties foodproperties = snackitem.CreateProperty<Item.FoodProperties>();
		// The FoodProperties object is created through the item itself, so these settings belong
		// to snackitem and not to a separate object.
		foodproperties.FoodType = Item.FoodProperties.FoodTypes.Snack;
		// The NourishmentBonus pairs rise with each food type: 5 and 10 for snacks, 10 and 20 for
		// ingredients, 20 and 40 for small meals, while the large meal uses the single value 500.
		foodproperties.NourishmentBonus = new VariableInteger(5, 10);


		//Distribution
		snackitem.AddNewDistributionRule(Location.ZoningTypes.Residential,    Location.Room.Purposes.Social,    Item.ItemDistributionRule.Rarity.Rare,   1, 4, Item.ItemDistributionRule.GameItemVisibilityWeight.Medium, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		// In every distribution call with counts, the first count never exceeds the second, for
		// example 1 and 4 here, then 5 and 10, 10 and 20, and 1 and 2. Residential rules use the
		// weight order Medium, Low, High, while commercial and industrial rules use Low, High,
		// High.
		snackitem.AddNewDistributionRule(Location.ZoningTypes.Residential,    Location.Room.Purposes.Eat, Item.ItemDistributionRule.Rarity.Rare,   5, 10, Item.ItemDistributionRule.GameItemVisibilityWeight.Medium, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		snackitem.AddNewDistributionRule(Location.ZoningTypes.Commercial,       Location.Room.Purposes.Eat,  Item.ItemDistributionRule.Rarity.Rare,  10, 20, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		// This rule uses the same zone and room as the line above but Uncommon rarity and a
		// smaller count of 1 to 2, compared with 10 to 20.
		snackitem.AddNewDistributionRule(Location.ZoningTypes.Commercial,       Location.Room.Purposes.Eat,    Item.ItemDistributionRule.Rarity.Uncommon,  1,  2, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		// This call uses the shorter overload, so rarity, counts and visibility weights are not
		// given here.
		snackitem.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Social);

		//Add the item type to the game
		items.Add(snackitem);


		//Create another item type
		Item ingredientitem = new Item("Cooking ingredient", "Cooking ingredients");

		//Item data
		ingredientitem.ItemValue   = Item.GameItemValues.Low;
		ingredientitem.Weight      = Item.GameItemWeights.VeryLight;
		ingredientitem.Durability = 100;
		ingredientitem.MaxDurability = 100;

		//Properties
		Item.FoodProperties foodproperties2 = ingredientitem.CreateProperty<Item.FoodProperties>();
		// The ingredient shares the FoodProperties type with the snack but sets the Ingredient
		// food type, and its bonus pair, 10 and 20, is twice the snack's.
		foodproperties2.FoodType = Item.FoodProperties.FoodTypes.Ingredient;
		foodproperties2.NourishmentBonus = new VariableInteger(10, 20);

		//Distribution
		ingredientitem.AddNewDistributionRule(Location.ZoningTypes.Residential,       Location.Room.Purposes.Eat,    Item.ItemDistributionRule.Rarity.Rare,  3,  9, Item.ItemDistributionRule.GameItemVisibilityWeight.Medium, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		ingredientitem.AddNewDistributionRule(Location.ZoningTypes.Commercial,    Location.Room.Purposes.Eat,   Item.ItemDistributionRule.Rarity.Rare,  9, 18, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		// The industrial storage counts, 18 to 36, are double the commercial eating counts of 9 to
		// 18 on the line above.
		ingredientitem.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Storage,  Item.ItemDistributionRule.Rarity.Rare,    18, 36, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		// This is a second Rare rule for commercial eating rooms, with counts of 5 to 20 instead
		// of 9 to 18.
		ingredientitem.AddNewDistributionRule(Location.ZoningTypes.Commercial,    Location.Room.Purposes.Eat,    Item.ItemDistributionRule.Rarity.Rare,   5, 20, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		ingredientitem.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Social);

		//Add the item type to the game
		items.Add(ingredientitem);


		//Create another item type
		Item cookeditem = new Item("Small meal", "Small meals");

		//Item data
		cookeditem.ItemValue   = Item.GameItemValues.Average;
		cookeditem.Weight      = Item.GameItemWeights.Moderate;
		cookeditem.Durability = 100;
		cookeditem.MaxDurability = 100;

		//Properties
		Item.FoodProperties foodproperties3 = cookeditem.CreateProperty<Item.FoodProperties>();
		// Both meals use the Meal food type, so the small and large meals differ here only in
		// their NourishmentBonus, 20 to 40 compared with 500.
		foodproperties3.FoodType = Item.FoodProperties.FoodTypes.Meal;
		foodproperties3.NourishmentBonus = new VariableInteger(20, 40);

		//Distribution
		cookeditem.AddNewDistributionRule(Location.ZoningTypes.Commercial,    Location.Room.Purposes.Eat,     Item.ItemDistributionRule.Rarity.Uncommon,  3,  6, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		// This repeats the commercial eating room and Uncommon rarity of the line above with
		// larger counts, 5 to 10 instead of 3 to 6.
		cookeditem.AddNewDistributionRule(Location.ZoningTypes.Commercial,    Location.Room.Purposes.Eat,    Item.ItemDistributionRule.Rarity.Uncommon,  5, 10, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High);

		//Add the item type to the game
		items.Add(cookeditem);


		//Create another item type
		Item specialitem = new Item("Large meal", "Large meals");

		//Mark this item as special
		specialitem.IsSpecial = true;

		//Item data
		specialitem.ItemValue   = Item.GameItemValues.Average;
		// IsSpecial is set before the item data, and of the four food items only this one sets it.
		specialitem.Weight      = Item.GameItemWeights.Moderate;
		specialitem.Durability = 100;
		specialitem.MaxDurability = 100;

		//Properties
		Item.FoodProperties foodproperties4 = specialitem.CreateProperty<Item.FoodProperties>();
		foodproperties4.FoodType = Item.FoodProperties.FoodTypes.Meal;
		// The single value 500 is far above the other food bonuses, which top out at 40.
		foodproperties4.NourishmentBonus = new VariableInteger(500);

		//Distribution
		specialitem.AddNewDistributionRule(Location.ZoningTypes.Commercial,    Location.Room.Purposes.Eat,   Item.ItemDistributionRule.Rarity.Rare,   1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High);

		//Add the item type to the game
		items.Add(specialitem);
	}
}
