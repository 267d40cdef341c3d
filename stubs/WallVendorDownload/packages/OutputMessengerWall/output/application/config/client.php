<?php
// Stand-in for the Wall's application config (vendor's OutputMessengerWall.zip); UpdateApplicationConfig and UpdateWebApiUrl fill it.
$config['wall_type'] = '';
$config['web_api_url'] = '';
