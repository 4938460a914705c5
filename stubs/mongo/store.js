// Shared part of the two MongoDB stand-ins in this folder (mongo.exe for the MongoDB shell,
// mongoimport.exe for mongoimport), as MongoDBShellHelper starts them: the "server" they talk to
// is a folder, not a process.
//
// Layout, under the folder named by the environment variable DORNETOR_MONGO_DATA:
//   <root>/<host>_<port>/                  one server; a host and port without a folder cannot be
//                                          reached (nor any, when the variable is unset)
//   <root>/<host>_<port>/users.json        optional: { "<user name>": "<password>", ... }; when
//                                          present, a login must name one of them with its password
//                                          (the authentication database is not checked)
//   <root>/<host>_<port>/<db>/             one database
//   <root>/<host>_<port>/<db>/<coll>.json  one collection: a JSON array of its documents in
//                                          Extended JSON ({ "$oid": "<24 hex>" } for an ObjectId,
//                                          { "$numberLong": "<digits>" } for a NumberLong)
// Inserted documents without an _id get a new ObjectId, as the first field.
'use strict';
const fs = require('fs');
const path = require('path');
const crypto = require('crypto');

const FLAGS = ['norc', 'quiet', 'nodb', 'shell', 'verbose', 'ipv6', 'tls', 'jsonArray',
  'tlsAllowInvalidHostnames', 'tlsAllowInvalidCertificates'];

// "--name value" pairs; a flag, or a name followed by another "--name", has no value.
function parseArgs(argv) {
  const options = {};
  for (let i = 0; i < argv.length; i++) {
    if (!argv[i].startsWith('--')) continue;
    const name = argv[i].slice(2);
    if (FLAGS.includes(name) || i + 1 >= argv.length || argv[i + 1].startsWith('--')) options[name] = true;
    else options[name] = argv[++i];
  }
  return options;
}

// Returns { dir } for a reachable server and accepted login, else { error: 'unreachable' | 'auth' |
// 'file', file }. Certificate files, when named, must exist (there is no TLS to use them for).
function connect(host, port, user, password, files) {
  const root = process.env.DORNETOR_MONGO_DATA;
  const dir = root ? path.join(root, `${host}_${port}`) : null;
  if (!dir || !fs.existsSync(dir) || !fs.statSync(dir).isDirectory()) return { error: 'unreachable' };
  const usersFile = path.join(dir, 'users.json');
  if (fs.existsSync(usersFile)) {
    const users = JSON.parse(fs.readFileSync(usersFile, 'utf8'));
    if (typeof user !== 'string' || !Object.prototype.hasOwnProperty.call(users, user) || users[user] !== password) return { error: 'auth' };
  }
  const missing = (files || []).find(f => typeof f === 'string' && !fs.existsSync(f));
  if (missing) return { error: 'file', file: missing };
  return { dir };
}

function listDirs(dir) {
  return fs.readdirSync(dir, { withFileTypes: true }).filter(e => e.isDirectory()).map(e => e.name).sort();
}

function collectionNames(dir, db) {
  const dbDir = path.join(dir, db);
  if (!fs.existsSync(dbDir)) return [];
  return fs.readdirSync(dbDir).filter(f => f.endsWith('.json')).map(f => f.slice(0, -5)).sort();
}

function readDocs(dir, db, coll) {
  const file = path.join(dir, db, coll + '.json');
  return fs.existsSync(file) ? JSON.parse(fs.readFileSync(file, 'utf8')) : [];
}

let counter = crypto.randomBytes(3).readUIntBE(0, 3);
function newObjectId() {
  const time = Math.floor(Date.now() / 1000).toString(16).padStart(8, '0');
  counter = (counter + 1) % 0x1000000;
  return time + crypto.randomBytes(5).toString('hex') + counter.toString(16).padStart(6, '0');
}

// Appends documents (already in Extended JSON form) to a collection, creating the database folder.
function insertDocs(dir, db, coll, docs) {
  const added = docs.map(d => ('_id' in d ? d : { _id: { $oid: newObjectId() }, ...d }));
  fs.mkdirSync(path.join(dir, db), { recursive: true });
  const file = path.join(dir, db, coll + '.json');
  fs.writeFileSync(file, JSON.stringify(readDocs(dir, db, coll).concat(added), null, 1));
  return added.length;
}

// Writes a whole line to fd 1 or 2, even when the pipe is non-blocking and momentarily full.
function writeLine(fd, text) {
  const buffer = Buffer.from(text + '\n');
  for (let offset = 0; offset < buffer.length;) {
    try { offset += fs.writeSync(fd, buffer, offset); } catch (e) { if (e.code !== 'EAGAIN') throw e; }
  }
}

module.exports = { parseArgs, connect, listDirs, collectionNames, readDocs, insertDocs, newObjectId, writeLine };
