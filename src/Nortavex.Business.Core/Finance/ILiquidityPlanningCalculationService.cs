/*
 * Declares liquidity planning series, each a list of date intervals with amounts computed from
 * LiquidityPlanningData. Inflows come from due debtor amounts by week, orders in progress,
 * opportunities and other inflow. Outflows come from due creditor amounts by week and other
 * outflow.
 */
using System.Collections.Generic;

namespace Nortavex.Business.Finance
{
    public interface ILiquidityPlanningCalculationService
    {
        List<(DateTimeInterval DateInterval, decimal Amount)> GetDueDebtorAmountByWeek(LiquidityPlanningData liquidityPlanningData);
        List<(DateTimeInterval DateInterval, decimal Amount)> GetForecastFromOrdersInProgress(LiquidityPlanningData liquidityPlanningData);
        List<(DateTimeInterval DateInterval, decimal Amount)> GetForecastFromOpportunities(LiquidityPlanningData liquidityPlanningData);
        List<(DateTimeInterval DateInterval, decimal Amount)> GetOtherLiquidityInflow(LiquidityPlanningData liquidityPlanningData);
        List<(DateTimeInterval DateInterval, decimal Amount)> GetDueCreditorAmountByWeek(LiquidityPlanningData liquidityPlanningData);
        List<(DateTimeInterval DateInterval, decimal Amount)> GetOtherLiquidityOutflow(LiquidityPlanningData liquidityPlanningData);
    }
}
