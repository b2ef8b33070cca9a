/*
 * Registers ten vehicle-part items in the item collection passed in by reference. Each block
 * builds one Item from a singular and a plural name and sets it up the same way. It gets Good
 * value, a weight, durability 100 of a maximum 100, the special and cannot-be-junked flags, the
 * shared "Vehicle part" special-use text and a ToolProperties property, and is then added. The
 * blocks differ only in their names and weight: the spark plugs and the air filter are Light, and
 * every other part is Moderate. Items go into the collection in the order the blocks appear.
 */
using Tortevik;
using static Tortevik.ItemManager;

public class ZafehouseScript_Item_VehicleParts
{
    /// <summary>
    /// The collection is only appended to here; no block reads, replaces or removes an entry
    /// already in it.
    /// </summary>
    public static void AddItemsToGame(ref ItemCollection items)
    {
        // The constructor takes the singular name first and the plural second, as every pair below
        // shows, for example "Tire" and "Tires".
        Item visible_fluid_1 = new Item("Radiator", "Radiators");
        visible_fluid_1.ItemValue = Item.GameItemValues.Good;
        visible_fluid_1.Weight = Item.GameItemWeights.Moderate;
        // Durability is set equal to MaxDurability, so each part starts at full condition;
        // changing one of the two without the other makes a part start worn or above its maximum.
        visible_fluid_1.Durability = 100;
        visible_fluid_1.MaxDurability = 100;
        visible_fluid_1.IsSpecial = true;
        visible_fluid_1.CannotBeJunked = true;
        // All ten parts carry exactly this SpecialUse text, so any check that picks out vehicle
        // parts by this string has to use the same spelling and case.
        visible_fluid_1.SpecialUse = "Vehicle part";
        // No field of the created ToolProperties is set in this file, so the part keeps whatever
        // values CreateProperty gives it.
        visible_fluid_1.CreateProperty<Item.ToolProperties>();
        items.Add(visible_fluid_1);

        Item visible_fluid_2 = new Item("Tire", "Tires");
        visible_fluid_2.ItemValue = Item.GameItemValues.Good;
        visible_fluid_2.Weight = Item.GameItemWeights.Moderate;
        visible_fluid_2.Durability = 100;
        visible_fluid_2.MaxDurability = 100;
        visible_fluid_2.IsSpecial = true;
        visible_fluid_2.CannotBeJunked = true;
        visible_fluid_2.SpecialUse = "Vehicle part";
        visible_fluid_2.CreateProperty<Item.ToolProperties>();
        items.Add(visible_fluid_2);

        Item visible_fluid_3 = new Item("Carburettor", "Carburettors");
        visible_fluid_3.ItemValue = Item.GameItemValues.Good;
        visible_fluid_3.Weight = Item.GameItemWeights.Moderate;
        visible_fluid_3.Durability = 100;
        visible_fluid_3.MaxDurability = 100;
        visible_fluid_3.IsSpecial = true;
        visible_fluid_3.CannotBeJunked = true;
        visible_fluid_3.SpecialUse = "Vehicle part";
        visible_fluid_3.CreateProperty<Item.ToolProperties>();
        items.Add(visible_fluid_3);

        Item visible_fluid_9 = new Item("Battery", "Batteries");
        visible_fluid_9.ItemValue = Item.GameItemValues.Good;
        visible_fluid_9.Weight = Item.GameItemWeights.Moderate;
        visible_fluid_9.Durability = 100;
        visible_fluid_9.MaxDurability = 100;
        visible_fluid_9.IsSpecial = true;
        visible_fluid_9.CannotBeJunked = true;
        visible_fluid_9.SpecialUse = "Vehicle part";
        visible_fluid_9.CreateProperty<Item.ToolProperties>();
        items.Add(visible_fluid_9);

        Item visible_fluid_12 = new Item("Set of spark plugs", "Sets of spark plugs");
        visible_fluid_12.ItemValue = Item.GameItemValues.Good;
        // Spark plugs are Light, and the air filter is the only other part here with this weight;
        // all the rest are Moderate.
        visible_fluid_12.Weight = Item.GameItemWeights.Light;
        visible_fluid_12.Durability = 100;
        visible_fluid_12.MaxDurability = 100;
        visible_fluid_12.IsSpecial = true;
        visible_fluid_12.CannotBeJunked = true;
        visible_fluid_12.SpecialUse = "Vehicle part";
        visible_fluid_12.CreateProperty<Item.ToolProperties>();
        items.Add(visible_fluid_12);

        Item visible_fluid_13 = new Item("Distributor", "Distributors");
        visible_fluid_13.ItemValue = Item.GameItemValues.Good;
        visible_fluid_13.Weight = Item.GameItemWeights.Moderate;
        visible_fluid_13.Durability = 100;
        visible_fluid_13.MaxDurability = 100;
        visible_fluid_13.IsSpecial = true;
        visible_fluid_13.CannotBeJunked = true;
        visible_fluid_13.SpecialUse = "Vehicle part";
        visible_fluid_13.CreateProperty<Item.ToolProperties>();
        items.Add(visible_fluid_13);

        Item visible_fluid_14 = new Item("Set of ignition leads", "Sets of ignition leads");
        visible_fluid_14.ItemValue = Item.GameItemValues.Good;
        visible_fluid_14.Weight = Item.GameItemWeights.Moderate;
        visible_fluid_14.Durability = 100;
        visible_fluid_14.MaxDurability = 100;
        visible_fluid_14.IsSpecial = true;
        visible_fluid_14.CannotBeJunked = true;
        visible_fluid_14.SpecialUse = "Vehicle part";
        visible_fluid_14.CreateProperty<Item.ToolProperties>();
        items.Add(visible_fluid_14);

        Item visible_fluid_15 = new Item("Air filter", "Air filters");
        visible_fluid_15.ItemValue = Item.GameItemValues.Good;
        visible_fluid_15.Weight = Item.GameItemWeights.Light;
        visible_fluid_15.Durability = 100;
        visible_fluid_15.MaxDurability = 100;
        visible_fluid_15.IsSpecial = true;
        visible_fluid_15.CannotBeJunked = true;
        visible_fluid_15.SpecialUse = "Vehicle part";
        visible_fluid_15.CreateProperty<Item.ToolProperties>();
        items.Add(visible_fluid_15);

        Item visible_fluid_16 = new Item("Fuel pump", "Fuel pumps");
        visible_fluid_16.ItemValue = Item.GameItemValues.Good;
        visible_fluid_16.Weight = Item.GameItemWeights.Moderate;
        visible_fluid_16.Durability = 100;
        visible_fluid_16.MaxDurability = 100;
        visible_fluid_16.IsSpecial = true;
        visible_fluid_16.CannotBeJunked = true;
        visible_fluid_16.SpecialUse = "Vehicle part";
        visible_fluid_16.CreateProperty<Item.ToolProperties>();
        items.Add(visible_fluid_16);

        Item visible_fluid_18 = new Item("Container of brake fluid", "Containers of brake fluid");
        visible_fluid_18.ItemValue = Item.GameItemValues.Good;
        visible_fluid_18.Weight = Item.GameItemWeights.Moderate;
        visible_fluid_18.Durability = 100;
        visible_fluid_18.MaxDurability = 100;
        visible_fluid_18.IsSpecial = true;
        visible_fluid_18.CannotBeJunked = true;
        visible_fluid_18.SpecialUse = "Vehicle part";
        visible_fluid_18.CreateProperty<Item.ToolProperties>();
        items.Add(visible_fluid_18);
    }
}
