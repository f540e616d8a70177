# Simulation case read by the simulator stand-in (stubs/Simulators): relief valves with their inlet streams, for
# Import > Simulator Relief Valves. Flow kg/h, pressure kPa, temperature C.
reliefvalve PSV-301
  inlet Drum Relief
reliefvalve PSV-302
  inlet Exchanger Relief
stream Drum Relief
  flow 15000
  pressure 1900
  temperature 50
  composition Methane=0.80 Ethane=0.12 Propane=0.08
stream Exchanger Relief
  flow 8000
  pressure 2300
  temperature 120
  composition Methane=0.70 Ethane=0.20 Propane=0.10
