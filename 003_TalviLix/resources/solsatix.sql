-- Local database of the player: <CommonApplicationData>\SolsaTix\izyPlayer\resources\solsatix.sqlite
-- Create it with: sqlite3 solsatix.sqlite < solsatix.sql
-- Ids of songs, albums and interpreters are text "<db>-<number>", e.g. "2-15".

CREATE TABLE options (
    item TEXT PRIMARY KEY,
    data TEXT
);

CREATE TABLE storage (
    id INTEGER PRIMARY KEY,
    path TEXT NOT NULL DEFAULT ''
);

CREATE TABLE interpreter (
    id TEXT PRIMARY KEY,
    name TEXT,
    txtid TEXT
);

CREATE TABLE album (
    id TEXT PRIMARY KEY,
    name TEXT,
    txtid TEXT,
    interpreter_id TEXT,
    storage_id INTEGER,
    path TEXT,
    count INTEGER,
    duration INTEGER,
    year INTEGER
);

CREATE TABLE song (
    id TEXT PRIMARY KEY,
    txtid TEXT,
    name TEXT,
    interpreter_id TEXT,
    album_id TEXT,
    storage_id INTEGER,
    path TEXT,
    status INTEGER,
    tnum INTEGER,
    duration INTEGER,
    pcount INTEGER DEFAULT 0,
    fsize INTEGER,
    lastplayed TEXT,
    lastdownload TEXT,
    lastcheck TEXT,
    license_id INTEGER
);

CREATE TABLE song_rate (
    user_id INTEGER,
    song_id TEXT,
    rate INTEGER,
    tags TEXT,
    last TEXT,
    PRIMARY KEY (user_id, song_id)
);

-- rank is the rowid: a song inserted without rank goes to the end, and into an emptied table from 1
CREATE TABLE playlist_current (
    rank INTEGER PRIMARY KEY,
    song_id TEXT
);

CREATE TABLE playlist (
    id INTEGER PRIMARY KEY,
    name TEXT,
    created TEXT,
    edited TEXT,
    count INTEGER DEFAULT 0,
    duration INTEGER DEFAULT 0,
    public INTEGER DEFAULT 0,
    user_id INTEGER DEFAULT 0,
    synch_in INTEGER DEFAULT 0,
    synch_out INTEGER DEFAULT 0,
    synch_in_stamp TEXT DEFAULT '0000-00-00 00:00:00',
    synch_out_stamp TEXT DEFAULT '0000-00-00 00:00:00'
);

CREATE TABLE playlist_data (
    playlist_id INTEGER,
    song_id TEXT,
    rank INTEGER
);

CREATE TABLE downloader (
    song_id TEXT,
    tag TEXT,
    rank INTEGER,
    status INTEGER,
    grp INTEGER,
    attempt INTEGER
);

CREATE TABLE cache (
    id TEXT PRIMARY KEY,
    lifetime INTEGER,
    downloaded TEXT
);

CREATE TABLE user (
    id INTEGER PRIMARY KEY,
    user TEXT,
    lastrate TEXT
);

-- username, password, subscription: the signed-in subscription kept by cUser
CREATE TABLE license (
    id INTEGER PRIMARY KEY,
    kid TEXT,
    notafter TEXT,
    username TEXT,
    password TEXT,
    subscription TEXT
);

CREATE TABLE myradio_data (
    interpreter_id TEXT,
    album_id TEXT,
    song_id TEXT
);

CREATE TABLE tmp_played (
    song_id TEXT,
    destination INTEGER,
    pdate TEXT
);

CREATE TABLE tmp_unsortedfiles (
    path TEXT
);

-- storages: 0 local files (song.path is the full path), 1 downloads (sylaza-storage-id),
-- 2 unsorted files (unsortedfiles-storage-id), 3 Bandzone (bandzone-storage-id);
-- an empty path is filled in by the program (default folder or folder dialog)
INSERT INTO storage (id, path) VALUES (0, '');
INSERT INTO storage (id, path) VALUES (1, '');
INSERT INTO storage (id, path) VALUES (2, '');
INSERT INTO storage (id, path) VALUES (3, '');

-- special playlists 1-5 (1 list, 2 music CD, 3 played album/files, 4 MyRadio, 5 special list);
-- user_id -1 keeps them out of the user's playlist lists, saved playlists get ids from 6
INSERT INTO playlist (id, name, created, edited, user_id) VALUES (1, 'Playlist', datetime('now'), datetime('now'), -1);
INSERT INTO playlist (id, name, created, edited, user_id) VALUES (2, 'Audio CD', datetime('now'), datetime('now'), -1);
INSERT INTO playlist (id, name, created, edited, user_id) VALUES (3, 'Album', datetime('now'), datetime('now'), -1);
INSERT INTO playlist (id, name, created, edited, user_id) VALUES (4, 'MyRadio', datetime('now'), datetime('now'), -1);
INSERT INTO playlist (id, name, created, edited, user_id) VALUES (5, 'Special', datetime('now'), datetime('now'), -1);

-- options read at the first start; any other option reads as "0"
INSERT INTO options (item, data) VALUES ('playlist-id', '1');
INSERT INTO options (item, data) VALUES ('playlist-virtual1-id', '1');
INSERT INTO options (item, data) VALUES ('playlist-virtual1-data', '0:0:0:0:-1');
INSERT INTO options (item, data) VALUES ('sylaza-storage-id', '1');
INSERT INTO options (item, data) VALUES ('unsortedfiles-storage-id', '2');
INSERT INTO options (item, data) VALUES ('bandzone-storage-id', '3');
INSERT INTO options (item, data) VALUES ('player-volume', '100');
