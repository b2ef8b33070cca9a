using System.Windows.Forms;
using Tortevik;
using Tortevik.ClothingManager;
using Tortevik.GameState;
using Tortevik.GameState.DataTypes;
using Tortevik.ItemManager;
using Tortevik.LocationManager;
using Tortevik.MapManager;
using Tortevik.PlayerCharacter;

public class ZafehouseScript_Item_Medicine
{
    public static void AddItemsToGame(ref ItemCollection items)
    {
        Item item = new Item("Splint", "Splints");

        item.ItemValue = Item.GameItemValues.valuePrecious;
        item.Weight = Item.GameItemWeights.weightLight;
        item.Durability = 100;
        item.MaxDurability = 100;

        // Medicine properties
        Item.MedicineProperties medicineProperties = item.CreateProperty<Item.MedicineProperties>();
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
        item.AddNewDistributionRule(Location.ZoningTypes.ltBusinessPharmacy, Location.Room.Purposes.rtShelf, Item.ItemDistributionRule.Rarity.UncommonForRoom, 1, 2);
        item.AddNewDistributionRule(Location.ZoningTypes.ltResidentialLargeBuilding, Location.Room.Purposes.rtShelf, Item.ItemDistributionRule.Rarity.UncommonForRoom, 4, 8);
        item.AddNewDistributionRule(Location.ZoningTypes.ltResidentialLargeBuilding, Location.Room.Purposes.rtDesk, Item.ItemDistributionRule.Rarity.RareForRoom, 1, 2);
        item.AddNewDistributionRule(Location.ZoningTypes.ltPoliceStation, Location.Room.Purposes.rtCabinet);

        items.Add(item);



        // Basic medicine ----------
        item = new Item("Bandage", "Bandages");

        item.ItemValue = Item.GameItemValues.valuePrecious;
        item.Weight = Item.GameItemWeights.weightCrumb;
        item.Durability = 100;
        item.MaxDurability = 100;

        // Medicine properties
        medicineProperties = item.CreateProperty<Item.MedicineProperties>();
        medicineProperties.SuppressZombieInfectionDuration = 240;
        medicineProperties.TreatsInjuries.Add("lacerations");
        medicineProperties.TreatsInjuries.Add("critical gunshot wound");
        medicineProperties.TreatsInjuries.Add("major gunshot wound");
        medicineProperties.TreatsInjuries.Add("minor gunshot wound");
        medicineProperties.ReducesInjuryDuration = 0.3F;

        // Distribution
        item.AddNewDistributionRule(Location.ZoningTypes.ltResidentialHouse, Location.Room.Purposes.rtDrawer, Item.ItemDistributionRule.Rarity.RareForRoom, 0, 2);
        item.AddNewDistributionRule(Location.ZoningTypes.ltBusinessPharmacy, Location.Room.Purposes.rtShelf, Item.ItemDistributionRule.Rarity.UncommonForRoom, 1, 4);
        item.AddNewDistributionRule(Location.ZoningTypes.ltResidentialApartment, Location.Room.Purposes.rtTableFew, Item.ItemDistributionRule.Rarity.UncommonForRoom, 1, 4);
        item.AddNewDistributionRule(Location.ZoningTypes.ltResidentialLargeBuilding, Location.Room.Purposes.rtStorage, Item.ItemDistributionRule.Rarity.SuperfluousForRoom, 8, 12);
        item.AddNewDistributionRule(Location.ZoningTypes.ltResidentialLargeBuilding, Location.Room.Purposes.rtShelf, Item.ItemDistributionRule.Rarity.SuperfluousForRoom, 4, 8);
        item.AddNewDistributionRule(Location.ZoningTypes.ltResidentialLargeBuilding, Location.Room.Purposes.rtTableFew, Item.ItemDistributionRule.Rarity.SuperfluousForRoom, 2, 4);

        items.Add(item);



        // Painkillers
        item = new Item("Packet of painkillers", "Packets of painkillers");

        item.ItemValue = Item.GameItemValues.valuePrecious;
        item.Weight = Item.GameItemWeights.weightCrumb;
        item.Durability = 100;
        item.MaxDurability = 100;
        item.InternalTextureName = "item_painkillers.jpg";

        // Medicine properties
        medicineProperties = item.CreateProperty<Item.MedicineProperties>();
        medicineProperties.SuppressZombieInfectionDuration = 240;
        medicineProperties.TreatsInjuries.Add("contusions");
        medicineProperties.ReducesInjuryDuration = 1.0F;
        medicineProperties.SuppressPainDuration = 360;
        medicineProperties.SuppressPainMagnitude = 0.5F;
        medicineProperties.DoesNotTreat = true;

        // Distribution
        item.AddNewDistributionRule(Location.ZoningTypes.ltBusinessPharmacy, Location.Room.Purposes.rtShelf, Item.ItemDistributionRule.Rarity.UncommonForRoom, 1, 2);
        item.AddNewDistributionRule(Location.ZoningTypes.ltResidentialLargeBuilding, Location.Room.Purposes.rtStorage, Item.ItemDistributionRule.Rarity.SuperfluousForRoom, 2, 12);
        item.AddNewDistributionRule(Location.ZoningTypes.ltResidentialLargeBuilding, Location.Room.Purposes.rtShelf, Item.ItemDistributionRule.Rarity.SuperfluousForRoom, 4, 8);
        item.AddNewDistributionRule(Location.ZoningTypes.ltResidentialLargeBuilding, Location.Room.Purposes.rtTableFew, Item.ItemDistributionRule.Rarity.SuperfluousForRoom, 2, 4);

        items.Add(item);



        // Antibiotics
        item = new Item("Dose of antibiotics", "Doses of antibiotics");

        item.ItemValue = Item.GameItemValues.valuePrecious;
        item.Weight = Item.GameItemWeights.weightCrumb;
        item.Durability = 100;
        item.MaxDurability = 100;
        item.InternalTextureName = "item_antibiotics.jpg";

        // Medicine properties
        medicineProperties = item.CreateProperty<Item.MedicineProperties>();
        medicineProperties.SuppressZombieInfectionDuration = 480;
        medicineProperties.BoostsZombieInfectionImmunity = true;

        // Distribution
        item.AddNewDistributionRule(Location.ZoningTypes.ltResidentialLargeBuilding, Location.Room.Purposes.rtStorage, Item.ItemDistributionRule.Rarity.UncommonForRoom, 2, 4);
        item.AddNewDistributionRule(Location.ZoningTypes.ltResidentialLargeBuilding, Location.Room.Purposes.rtShelf, Item.ItemDistributionRule.Rarity.UncommonForRoom, 2, 4);

        items.Add(item);
    }
}
