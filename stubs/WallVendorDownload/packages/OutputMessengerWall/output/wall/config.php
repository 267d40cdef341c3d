<?php
// Stand-in for the Wall page config (vendor's OutputMessengerWall.zip); DownloadModule.UpdateWallConfig fills it.
$urlParts = parse_url($_SERVER['HTTP_HOST']);
$host_url = 'http://' . $urlParts['host'];
$wall_type = '';
$sock_url = '';
$isWebSocket = false;
$prof_url = '';
