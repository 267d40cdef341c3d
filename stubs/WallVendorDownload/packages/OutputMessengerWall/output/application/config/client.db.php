<?php
// Stand-in for the Wall's database config (vendor's OutputMessengerWall.zip); DownloadModule.UpdateDbConfig fills it.
$db['default']['hostname'] = '';
$db['default']['username'] = '';
$db['default']['password'] = '';
$db['default']['database'] = '';
