{"game_online": {"count": 3}, "registered_users": 42, "total_kills": 1280, "total_wins": 97}
