/*
 * Registers ten wearable protection items (head, chest and arm slots) into the item collection
 * passed in. Each item is built with value, weight, durability and body slot, then gets a
 * ToolProperties block holding ranged, melee and condition bonuses. Most items are then given one
 * or more distribution rules keyed by zoning type, room purpose and rarity before being added. One
 * local variable is reused for every item, so each item must be fully configured before its
 * items.Add call and the next reassignment.
 */
using System.Linq;
using Tortevik;
using static Tortevik.LocationManager;
using static Tortevik.ItemManager;



public class ZafehouseScript_Item_ProtectionGear
{

    /// <summary>
    /// The collection is taken by ref but is never reassigned here; the method only calls Add on
    /// it, once per item, in a fixed order.
    /// </summary>
    public static void AddItemsToGame(ref ItemManager.ItemCollection items)
    { 
     
            // Reused for every item below. Each block sets it, configures it, and adds it before
            // it is overwritten.
            Item item;

            //vest military
            item = new Item("Ballistics vest", "Ballistics vests")
            {
                ItemValue = Item.GameItemValues.VeryGood,
                Weight = Item.GameItemWeights.Moderate,
                Durability = 100,
                MaxDurability = 100,
                WornOnBody = Item.BodyLocations.Chest,
                SpecialUse = "Provides protection from projectile and melee attacks.",
            };

            // Every item gets the same three bonuses. The ConditionBonus range of 40 to 60 is
            // identical across all ten items, so only the ranged and melee pairs tell them apart.
            item.CreateProperty<Item.ToolProperties>().With(p =>
            {
                // Each VariableInteger pair is written lower value first. For this vest the ranged
                // pair of 20 to 30 sits well above the melee pair of 8 to 12, the reverse of the
                // riot shield below.
                p.RangedProtectionBonus = new VariableInteger(20, 30);
                p.MeleeProtectionBonus = new VariableInteger(8, 12);
                p.ConditionBonus = new VariableInteger(40, 60);
            });

            // Places the vest only in storage rooms of governmental law zones at Common rarity.
            // The trailing 1 and 3 are passed through as given.
            item.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Common, 1, 3);


            // Added after its properties and rule are attached, so the stored item already carries
            // them.
            items.Add(item);


            //riot shield
            item = new Item("Riot shield", "Riot shields")
            {
                ItemValue = Item.GameItemValues.VeryGood,
                Weight = Item.GameItemWeights.Moderate,
                Durability = 100,
                MaxDurability = 100,
                WornOnBody = Item.BodyLocations.Arms,
                SpecialUse = "A large protective barrier designed to deflect melee blows and control crowds.",
            };

            item.CreateProperty<Item.ToolProperties>().With(p =>
            {
                // This is the opposite balance to the vest: melee 20 to 25 against ranged 8 to 12.
                // It is worn on the Arms slot rather than the Chest.
                p.RangedProtectionBonus = new VariableInteger(8, 12);
                p.MeleeProtectionBonus = new VariableInteger(20, 25);
                p.ConditionBonus = new VariableInteger(40, 60);
            });
            item.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Common, 1,3);
          
           items.Add(item);

            //riot helmet
            item = new Item("Riot helmet", "Riot helmets")
            {
                ItemValue = Item.GameItemValues.VeryGood,
                Weight = Item.GameItemWeights.Moderate,
                Durability = 100,
                MaxDurability = 100,
                WornOnBody = Item.BodyLocations.Head,
                SpecialUse = "Provides protection for the head.",
            };

            item.CreateProperty<Item.ToolProperties>().With(p =>
            {
                p.RangedProtectionBonus = new VariableInteger(6, 8);
                p.MeleeProtectionBonus = new VariableInteger(10, 14);
                p.ConditionBonus = new VariableInteger(40, 60);
            });
            // This uses the same zone, room and rarity as the vest and riot shield, so all three
            // riot-style items share one distribution pattern.
            item.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Common, 1, 3);

            items.Add(item);


            //construct worker hardhat
            item = new Item("Hard hat", "Hard hats")
            {
                ItemValue = Item.GameItemValues.Average,
                Weight = Item.GameItemWeights.Moderate,
                Durability = 100,
                MaxDurability = 100,
                WornOnBody = Item.BodyLocations.Head,
                SpecialUse = "Provides protection for the head.",
            };

            // The hard hat and the hockey mask have identical bonus pairs (ranged 4 to 6, melee 8
            // to 10). They differ in value, weight, texture and where they are distributed.
            item.CreateProperty<Item.ToolProperties>().With(p =>
            {
                p.RangedProtectionBonus = new VariableInteger(4, 6);
                p.MeleeProtectionBonus = new VariableInteger(8, 10);
                p.ConditionBonus = new VariableInteger(40, 60);
            });

            // ZoningTypes.All is used here instead of a single zone, with Rare rarity, so this one
            // rule covers storage rooms in every zoning type.
            item.AddNewDistributionRule(Location.ZoningTypes.All, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Rare, 1, 3);
            items.Add(item);


            //hockey mask
            item = new Item("Hockey mask", "Hockey masks")
            {
                ItemValue = Item.GameItemValues.Average,
                Weight = Item.GameItemWeights.Light,
                Durability = 100,
                MaxDurability = 100,
                InternalTextureName = "item_hockeymask.jpg",
                WornOnBody = Item.BodyLocations.Head,
                SpecialUse = "Provides protection for the head.",               
            };

            // Together with the motorcycle jacket, this is one of only two items here that set
            // InternalTextureName.
            item.CreateProperty<Item.ToolProperties>().With(p =>
            {
                p.RangedProtectionBonus = new VariableInteger(4, 6);
                p.MeleeProtectionBonus = new VariableInteger(8, 10);
                p.ConditionBonus = new VariableInteger(40, 60);
            });

            // The hockey mask has two rules: Common in commercial storage with a trailing pair of
            // 1 and 2, and Rare in residential storage with 1 and 1.
            item.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Common, 1, 2);
            item.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Rare, 1, 1);

            items.Add(item);

            //motorcycle helmet
            item = new Item("Motorcycle helmet", "Motorcycle helmets")
            {
                ItemValue = Item.GameItemValues.Average,
                Weight = Item.GameItemWeights.Moderate,
                Durability = 100,
                MaxDurability = 100,
                WornOnBody = Item.BodyLocations.Head,
                SpecialUse = "Provides protection for the head.",
            };

            item.CreateProperty<Item.ToolProperties>().With(p =>
            {
                p.RangedProtectionBonus = new VariableInteger(6, 8);
                p.MeleeProtectionBonus = new VariableInteger(8, 12);
                p.ConditionBonus = new VariableInteger(40, 60);
            });
            // The motorcycle helmet and the motorcycle jacket both use a single Rare residential
            // storage rule with a trailing pair of 1 and 1.
            item.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Rare, 1, 1);

            items.Add(item);


            //motorcycle jacket
            item = new Item("Motorcycle jacket", "Motorcycle jackets")
            {
                ItemValue = Item.GameItemValues.Average,
                Weight = Item.GameItemWeights.Light,
                Durability = 100,
                MaxDurability = 100,
                WornOnBody = Item.BodyLocations.Chest,
                InternalTextureName = "item_motorcyclejacket.jpg",
                SpecialUse = "Provides protection for the body.",
             };

            item.CreateProperty<Item.ToolProperties>().With(p =>
            {
                // The jacket's melee range of 10 to 15 is higher than the motorcycle helmet's 8 to
                // 12, while its ranged range of 4 to 6 is lower than the helmet's 6 to 8.
                p.RangedProtectionBonus = new VariableInteger(4, 6);
                p.MeleeProtectionBonus = new VariableInteger(10, 15);
                p.ConditionBonus = new VariableInteger(40, 60);
            });
            item.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Rare, 1,1);


            items.Add(item);

            
            //combat vest high armor
            item = new Item("Combat vest", "Combat vests")
            {
                ItemValue = Item.GameItemValues.VeryGood,
                Weight = Item.GameItemWeights.Moderate,
                Durability = 100,
                MaxDurability = 100,
                WornOnBody = Item.BodyLocations.Chest,
                SpecialUse = "Provides heavy protection from projectile and melee attacks.",
            };

            // The combat vest's ranges exceed the ballistics vest on both counts. Ranged is 25 to
            // 35 against 20 to 30, and melee is 16 to 20 against 8 to 12.
            item.CreateProperty<Item.ToolProperties>().With(p =>
            {
                p.RangedProtectionBonus = new VariableInteger(25, 35);
                p.MeleeProtectionBonus = new VariableInteger(16, 20);
                p.ConditionBonus = new VariableInteger(40, 60);
            });

            // Unlike the items above, the combat vest, shield and helmet are added without any
            // distribution rule being attached in this method.
            items.Add(item);

            
            //combat shield
            item = new Item("Combat shield", "Combat shields")
            {
                ItemValue = Item.GameItemValues.VeryGood,
                Weight = Item.GameItemWeights.Moderate,
                Durability = 100,
                MaxDurability = 100,
                WornOnBody = Item.BodyLocations.Arms,
                SpecialUse = "A large, heavy protective barrier designed to deflect melee and projectiles.",
           };

            item.CreateProperty<Item.ToolProperties>().With(p =>
            {
                // The combat shield keeps the riot shield's melee-over-ranged balance but raises
                // both ranges: melee goes from 20 to 25 up to 23 to 30, and ranged from 8 to 12 up
                // to 16 to 20.
                p.RangedProtectionBonus = new VariableInteger(16, 20);
                p.MeleeProtectionBonus = new VariableInteger(23, 30);
                p.ConditionBonus = new VariableInteger(40, 60);
            });

            items.Add(item);

            
            //combat helmet
            item = new Item("Combat helmet", "Combat helmets")
            {
                ItemValue = Item.GameItemValues.VeryGood,
                Weight = Item.GameItemWeights.Moderate,
                Durability = 100,
                MaxDurability = 100,
                WornOnBody = Item.BodyLocations.Head,
                SpecialUse = "Provides heavy protection for the head.",
            };

            item.CreateProperty<Item.ToolProperties>().With(p =>
            {
                // The combat helmet has the highest head-slot ranges in this method, with ranged 8
                // to 10 and melee 12 to 14. The riot helmet is next at 6 to 8 and 10 to 14.
                p.RangedProtectionBonus = new VariableInteger(8, 10);
                p.MeleeProtectionBonus = new VariableInteger(12, 14);
                p.ConditionBonus = new VariableInteger(40, 60);
            });

            // This is the last Add. After it the collection holds all ten items in declaration
            // order.
            items.Add(item);
            
     }


} // class
