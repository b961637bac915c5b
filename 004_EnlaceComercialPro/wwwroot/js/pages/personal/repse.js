// REPSE page: the view declares no markup of its own and the server exposes no REPSE endpoint (RepseDatos has no controller), so there is nothing for a script to drive yet.
