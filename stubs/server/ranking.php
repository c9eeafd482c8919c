<!-- Stand-in for the game server's ranking page, served as a static file. -->
<html><body><h1>Ranking</h1><ol><li>jogador1 - 40 kills</li><li>jogador2 - 25 kills</li></ol></body></html>
