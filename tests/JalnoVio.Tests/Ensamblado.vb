' Las pruebas comparten la base local y el estado global del programa (Conexion.entorno, My.Settings):
' se ejecutan de una en una.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
' Tras cada prueba, los catálogos globales vuelven a como estaban al empezar (Bd.vb, RestaurarCatalogosAttribute).
<Assembly: RestaurarCatalogosAttribute>
