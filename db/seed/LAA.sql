-- LAA fee schedules for fee date range 1 (the LAAFeeSetsAndLimits and RVGFees date ranges a caller passes; its limits date range), area LON.
-- Claim code limits, one per fee type: FixedFee and ActualCosts claim costs, travel and waiting capped at the limit; PSFees is the
-- police-station scheme, its limit the escape fee threshold; MagCourtFees takes the magistrates' court standard fees below.
INSERT INTO LAAClaimCodeLimits (ClaimCodeRule, Area, DateRange, Type, ClaimLimit) VALUES
  ('FIXED', 'LON', 1, 'FixedFee', 350), ('CAPPED', 'LON', 1, 'ActualCosts', 1500), ('POLICE', 'LON', 1, 'PSFees', 650),
  ('MAGCOURT', 'LON', 1, 'MagCourtFees', 0);

-- Magistrates' court standard fees of category 1A in every area: core costs up to 350 earn the lower fee, up to 800 the higher fee,
-- above 800 a non-standard fee of the costs.
INSERT INTO LAAStandardFees (DateRange, AreaCode, StandardFeeCategory, LowerStandardFee, LowerStandardFeeLimit, HigherStandardFee,
  HigherStandardFeeLimit, UpliftPercent, TravelWaitingLimit) VALUES
  (1, NULL, '1A', 250, 350, 450, 800, 20, 100);

-- RVG fees: the 1.0 fee for a matter value up to each step.
INSERT INTO tblRVGFees (DateRange, ValueLimit, Fee) VALUES
  (1, 500, 49), (1, 1000, 88), (1, 1500, 127), (1, 2000, 166), (1, 3000, 222), (1, 4000, 278), (1, 5000, 334);
