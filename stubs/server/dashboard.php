<!-- Stand-in for the game server's account dashboard, served as a static file. -->
<html><body><h1>Painel</h1><p>Conta de teste.</p></body></html>
