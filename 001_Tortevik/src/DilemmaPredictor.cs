using static Tortevik.BattleManager;

/*
 * Rates the odds of a battle from the results of the last simulated battle.
 */
public static class DilemmaPredictor
{
    public static Odds PredictOddsFromLastSimulatedBattle()
    {
        if (ImpromptuResults.AverageSurvivorsKilled <= 5f)
        {
            return Odds.Fantastic;
        }

        if (ImpromptuResults.AverageSurvivorsKilled <= 25f)
        {
            return Odds.Excellent;
        }

        if (ImpromptuResults.AverageSurvivorsKilled <= 50f)
        {
            return Odds.Average;
        }

        return Odds.Poor;
    }

    public enum Odds
    {
        Fantastic = 0,
        Excellent = 1,
        Average = 2,
        Poor = 3
    }
}
