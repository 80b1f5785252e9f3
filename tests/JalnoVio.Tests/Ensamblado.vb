' Las pruebas comparten la base local y el estado global del programa (Conexion.entorno, My.Settings):
' se ejecutan de una en una.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
