/*
 * Registers four medical items in turn: splint, bandage, painkillers and antibiotics. Each block
 * creates an Item with singular and plural names and sets value, weight and durability. It then
 * fills a medicine property object from CreateProperty with treated injuries and effects, adds
 * distribution rules by zoning type and room purpose, and calls items.Add. The variables item and
 * medicineProperties are reused, so each block must begin with a fresh new Item and CreateProperty
 * before any setting. Otherwise the changes would land on the item already added.
 */
using System.Windows.Forms;
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;

public class ZafehouseScript_Item_Medicine
{
    public static void AddItemsToGame(ref ItemCollection items)
    {
        Item item = new Item("Splint", "Splints");

        item.ItemValue = Item.GameItemValues.Great;
        item.Weight = Item.GameItemWeights.Light;
        item.Durability = 100;
        item.MaxDurability = 100;

        // Medicine properties
        Item.MedicineProperties medicineProperties = item.CreateProperty<Item.MedicineProperties>();
        // Each broken limb has a separate entry for each side, eight strings in all, and the
        // splint treats nothing else.
        medicineProperties.TreatsInjuries.Add("broken left arm");
        medicineProperties.TreatsInjuries.Add("broken right arm");
        medicineProperties.TreatsInjuries.Add("broken left leg");
        medicineProperties.TreatsInjuries.Add("broken right leg");
        medicineProperties.TreatsInjuries.Add("broken left hand");
        medicineProperties.TreatsInjuries.Add("broken right hand");
        medicineProperties.TreatsInjuries.Add("broken left ankle");
        medicineProperties.TreatsInjuries.Add("broken right ankle");
        medicineProperties.ReducesInjuryDuration = 0.8F;

        // Distribution
        item.AddNewDistributionRule(Location.ZoningTypes.GovernmentalHealth, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Uncommon, 1, 2);
        item.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Uncommon, 4, 8);
        item.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Work, Item.ItemDistributionRule.Rarity.Rare, 1, 2);
        // Only zoning type and room purpose are passed here, so rarity and counts come from the
        // other signature of AddNewDistributionRule.
        item.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Storage);

        items.Add(item);



        // Basic medicine ----------
        item = new Item("Bandage", "Bandages");

        item.ItemValue = Item.GameItemValues.Great;
        item.Weight = Item.GameItemWeights.Negligible;
        item.Durability = 100;
        item.MaxDurability = 100;

        // Medicine properties
        medicineProperties = item.CreateProperty<Item.MedicineProperties>();
        // Unlike the splint, bandages also set a zombie infection suppression duration of 240,
        // alongside four wound types.
        medicineProperties.SuppressZombieInfectionDuration = 240;
        medicineProperties.TreatsInjuries.Add("lacerations");
        medicineProperties.TreatsInjuries.Add("critical gunshot wound");
        medicineProperties.TreatsInjuries.Add("major gunshot wound");
        medicineProperties.TreatsInjuries.Add("minor gunshot wound");
        medicineProperties.ReducesInjuryDuration = 0.3F;

        // Distribution
        item.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Rare, 0, 2);
        item.AddNewDistributionRule(Location.ZoningTypes.GovernmentalHealth, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Uncommon, 1, 4);
        item.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Social, Item.ItemDistributionRule.Rarity.Uncommon, 1, 4);
        item.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Common, 8, 12);
        item.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Common, 4, 8);
        item.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Social, Item.ItemDistributionRule.Rarity.Common, 2, 4);

        items.Add(item);



        // Painkillers
        item = new Item("Packet of painkillers", "Packets of painkillers");

        item.ItemValue = Item.GameItemValues.Great;
        item.Weight = Item.GameItemWeights.Negligible;
        item.Durability = 100;
        item.MaxDurability = 100;
        // Painkillers and antibiotics set an explicit texture name, but the splint and bandage do
        // not.
        item.InternalTextureName = "item_painkillers.jpg";

        // Medicine properties
        medicineProperties = item.CreateProperty<Item.MedicineProperties>();
        // Uses the same infection suppression value as the bandage, 240, and adds pain suppression
        // with duration 360 and magnitude 0.5.
        medicineProperties.SuppressZombieInfectionDuration = 240;
        medicineProperties.TreatsInjuries.Add("contusions");
        medicineProperties.ReducesInjuryDuration = 1.0F;
        medicineProperties.SuppressPainDuration = 360;
        medicineProperties.SuppressPainMagnitude = 0.5F;
        medicineProperties.DoesNotTreat = true;

        // Distribution
        item.AddNewDistributionRule(Location.ZoningTypes.GovernmentalHealth, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Uncommon, 1, 2);
        item.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Common, 2, 12);
        item.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Common, 4, 8);
        item.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Social, Item.ItemDistributionRule.Rarity.Common, 2, 4);

        items.Add(item);



        // Antibiotics
        item = new Item("Dose of antibiotics", "Doses of antibiotics");

        item.ItemValue = Item.GameItemValues.Great;
        item.Weight = Item.GameItemWeights.Negligible;
        item.Durability = 100;
        item.MaxDurability = 100;
        item.InternalTextureName = "item_antibiotics.jpg";

        // Medicine properties
        medicineProperties = item.CreateProperty<Item.MedicineProperties>();
        // No injuries are listed for antibiotics. Their only medicine settings are infection
        // suppression of 480, twice the bandage's 240, and the immunity boost flag.
        medicineProperties.SuppressZombieInfectionDuration = 480;
        medicineProperties.BoostsZombieInfectionImmunity = true;

        // Distribution
        item.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Uncommon, 2, 4);
        item.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Uncommon, 2, 4);

        items.Add(item);
    }
}
