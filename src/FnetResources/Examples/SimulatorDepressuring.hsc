# Simulation case read by the simulator stand-in (stubs/Simulators): depressuring utilities with their results, for
# Import > Depressuring. Each result row: time s, flow kg/h, pressure kPa, temperature C.
depressuring BDV-401
  composition Methane=0.90 Ethane=0.07 Propane=0.03
  result 0 12000 5000 40
  result 60 9500 3600 22
  result 300 4200 1500 -5
  result 900 900 690 -20
