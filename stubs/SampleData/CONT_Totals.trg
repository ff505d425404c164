[Target]
Modify=0

[Calculations]
Calc0=Total

[DB]
Path=@DB@
