# Simulation case read by the simulator stand-in (stubs/Simulators): its streams, for Import > Simulator Streams.
# An object starts at the left edge (kind and name); indented lines give flow kg/h, pressure kPa, temperature C.
stream Compressor Discharge
  flow 32000
  pressure 4200
  temperature 95
  mw 19.1
  composition Methane=0.84 Ethane=0.10 Propane=0.06
stream Separator Vapour
  flow 21000
  pressure 1800
  temperature 35
  mw 18.2
  composition Methane=0.88 Ethane=0.08 Propane=0.04
